' Validates an XML file against an XSD file and reports the outcome through the EventLogger. Each
' logged message raises XEvent through the Info setter. Every run logs the result line first and
' then a separate validation_finished message.
Imports System.Xml.Linq
Imports System.Xml.Schema


Public Class XMLValidator

    Public WithEvents Logger As New EventLogger
    Public Sub WriteLog(ByVal Strg As String)
        Logger.Info = Strg
    End Sub

    Public Sub ValidateXDocument(xmlFilePath As String, xsdFilePath As String)

        Dim xDocument = System.Xml.Linq.XDocument.Load(xmlFilePath)
        Dim xmlSchemaSet = New XmlSchemaSet()
        xmlSchemaSet.Add(Nothing, xsdFilePath)

        ' Setup validation error builder
        Dim errorBuilder = New XmlValidationErrorBuilder()
        xDocument.Validate(xmlSchemaSet, AddressOf errorBuilder.ValidationEventHandler)

        ' Check if errors are found and if so, report them.
        Dim errors = errorBuilder.GetErrors()
        ' GetErrors returns Nothing when no error was collected, so only a failing document takes
        ' this branch and returns early.
        If (errors IsNot Nothing) Then

            WriteLog("Validation failed. Erors: " & errors)
            WriteLog("validation_finished")
            Return

        End If


        WriteLog("Validation OK. No errors in this document.")
        WriteLog("validation_finished")

    End Sub

End Class
