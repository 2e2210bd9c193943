' Collects schema validation errors raised during XDocument.Validate and turns them into one
' report string: a count line, then one bulleted message per error.
Imports System.Xml.Schema
Imports System.Text

Public Class XmlValidationErrorBuilder
    Private _errors As List(Of ValidationEventArgs) = New List(Of ValidationEventArgs)

    Public Sub ValidationEventHandler(sender As Object, args As ValidationEventArgs)
        ' Warnings are dropped, so a document with only warnings reports as valid.
        If args.Severity = XmlSeverityType.Error Then
            _errors.Add(args)
        End If
    End Sub

    Public Function GetErrors() As String
        If _errors.Count = 0 Then
            ' Returning Nothing here lets the caller's null check treat the document as valid.
            Return Nothing
        End If

        Dim output As StringBuilder = New StringBuilder()
        output.Append("The following ")
        output.Append(_errors.Count.ToString())
        output.AppendLine(" error(s) were found while validating the XML document against the XSD:")

        For Each [error] In _errors
            output.Append("* ")
            output.AppendLine([error].Message)
        Next

        Return output.ToString()
    End Function

End Class
