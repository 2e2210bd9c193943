''' <summary>
''' Tests check XMLValidator against a small schema: element A holding up to nine N elements typed
''' xs:int. The Validate helper writes the schema and the document into a temp folder, validates
''' them, and returns the logger messages in order. EventLoggerTests checks that each Info
''' assignment raises XEvent and that RaiseEvents fires both events.
''' </summary>
Public Class ValidatorTests

    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName

    ''' <summary>
    ''' Each call rewrites a.xsd and a.xml in the test's own folder.
    ''' </summary>
    Private Function Validate(Xml As String) As List(Of String)
        Dim Xsd = Path.Combine(Folder, "a.xsd")
        File.WriteAllText(Xsd, "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:element name=""A""><xs:complexType><xs:sequence>" &
                          "<xs:element name=""N"" type=""xs:int"" maxOccurs=""9""/>" &
                          "</xs:sequence></xs:complexType></xs:element></xs:schema>")
        Dim XmlFile = Path.Combine(Folder, "a.xml")
        File.WriteAllText(XmlFile, Xml)
        Dim Messages As New List(Of String)
        Dim Validator As New XMLValidator
        AddHandler Validator.Logger.XEvent, Sub() Messages.Add(Validator.Logger.Info)
        Validator.ValidateXDocument(XmlFile, Xsd)
        Return Messages
    End Function

    <Fact>
    Public Sub ValidDocumentPasses()
        Assert.Equal({"Validation OK. No errors in this document.", "validation_finished"}, Validate("<A><N>1</N></A>"))
    End Sub

    <Fact>
    Public Sub InvalidDocumentListsEachError()
        ' Both "x" and "y" fail xs:int, giving two errors.
        Dim Messages = Validate("<A><N>x</N><N>y</N></A>")
        Assert.Equal(2, Messages.Count)
        ' The first message is multi-line: one summary line and then one "* " line per error, so
        ' two errors make three lines.
        Dim Lines = Messages(0).Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries)
        Assert.StartsWith("Validation failed. Erors: The following 2 error(s) were found", Lines(0))
        Assert.Equal(3, Lines.Length)
        Assert.All(Lines.Skip(1), Sub(l) Assert.StartsWith("* ", l))
        Assert.Equal("validation_finished", Messages(1))
    End Sub

End Class

''' <summary>
''' Info raises XEvent on every assignment, and RaiseEvents raises XEvent and then YEvent.
''' </summary>
Public Class EventLoggerTests

    <Fact>
    Public Sub InfoRaisesXEventAndRaiseEventsRaisesBoth()
        Dim Logger As New EventLogger
        Dim Raised As New List(Of String)
        AddHandler Logger.XEvent, Sub() Raised.Add("X:" & Logger.Info)
        AddHandler Logger.YEvent, Sub() Raised.Add("Y:" & Logger.Info)
        Logger.Info = "a"
        ' Assigning the same value again still raises XEvent; there is no change check.
        Logger.Info = "a"
        Logger.RaiseEvents()
        Assert.Equal({"X:a", "X:a", "X:a", "Y:a"}, Raised)
    End Sub

End Class
