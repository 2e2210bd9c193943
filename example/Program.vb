' Usage: MaxRecords InFile TableName OutFile MetaDataTable LogFile Modulo [SchemaFile]
Module Program

    Sub Main(args As String())
        Dim Converter As New BMEcatConverter
        AddHandler Converter.Logger.XEvent, Sub() Console.WriteLine(Converter.Logger.Info)
        ' Needs at least seven arguments, or indexing fails; they pass in the order of the usage
        ' line.
        Converter.MakeBMEcat(args(0), args(1), args(2), args(3), args(4), args(5), args(6))

        If args.Length > 7 Then
            Dim Validator As New XMLValidator
            AddHandler Validator.Logger.XEvent, Sub() Console.WriteLine(Validator.Logger.Info)
            ' Runs after conversion so it validates the freshly written output file against the
            ' schema path.
            Validator.ValidateXDocument(args(3), args(7))
        End If
    End Sub

End Module
