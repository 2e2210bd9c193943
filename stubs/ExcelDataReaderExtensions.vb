' Stand-in for the package ExcelDataReader.DataSet (not served by the registry here): only the members
' that BMEcatConverter calls. The reading itself is done by ExcelDataReader.

Public Class ExcelDataSetConfiguration
    Public Property ConfigureDataTable As Func(Of IExcelDataReader, ExcelDataTableConfiguration)
End Class

Public Class ExcelDataTableConfiguration
    Public Property UseHeaderRow As Boolean
End Class

Public Module ExcelDataReaderExtensions

    ''' <summary>
    ''' Reads every sheet of the reader into a DataSet, one DataTable per sheet, named after the sheet.
    ''' </summary>
    <Extension>
    Public Function AsDataSet(Reader As IExcelDataReader, Configuration As ExcelDataSetConfiguration) As DataSet
        Dim Result As New DataSet()
        Do
            Dim Table As New DataTable(Reader.Name)
            Dim TableConfiguration = Configuration?.ConfigureDataTable?.Invoke(Reader)
            Dim UseHeaderRow = TableConfiguration IsNot Nothing AndAlso TableConfiguration.UseHeaderRow
            Dim HasRow = Reader.Read()
            For i = 0 To Reader.FieldCount - 1
                Dim Name = If(UseHeaderRow AndAlso HasRow, Convert.ToString(Reader.GetValue(i)), "")
                Table.Columns.Add(If(Name = "", "Column" & i, Name), GetType(Object))
            Next
            If UseHeaderRow Then HasRow = Reader.Read()
            While HasRow
                Dim Values(Reader.FieldCount - 1) As Object
                Reader.GetValues(Values)
                Table.Rows.Add(Values)
                HasRow = Reader.Read()
            End While
            Result.Tables.Add(Table)
        Loop While Reader.NextResult()
        Return Result
    End Function

End Module
