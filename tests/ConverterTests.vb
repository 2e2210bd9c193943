''' <summary>
''' Tests run BMEcatConverter on products.xlsx, which sits in the test output folder, and write the
''' output and log files into a temp folder. The Convert helper wires the converter's logger into a
''' message list and returns the output path. It returns that path even when nothing was written.
''' The tests check the product XML in the BMEcat 2005 namespace, the refusal of a sheet that lacks
''' required columns, the header built from the "Meta" sheet, header-row reading, and the small
''' parsing and default helpers.
''' </summary>
Public Class ConverterTests

    Private ReadOnly Workbook As String = Path.Combine(AppContext.BaseDirectory, "products.xlsx")
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test gets its own folder and
    ''' out.xml and log.txt never collide between tests.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' Every element lookup needs this namespace; without it Descendants and Element find nothing.
    ''' </summary>
    Private ReadOnly Ns As XNamespace = "http://www.bmecat.org/bmecat/2005fd"

    ''' <summary>
    ''' Messages arrive in raise order, so callers can assert on the last one. Modulo is fixed at 1.
    ''' </summary>
    Private Function Convert(MaxRecords As Integer, Sheet As String, Messages As List(Of String)) As String
        Dim Converter As New BMEcatConverter
        AddHandler Converter.Logger.XEvent, Sub() Messages.Add(Converter.Logger.Info)
        Dim OutFile = Path.Combine(Folder, "out.xml")
        Converter.MakeBMEcat(MaxRecords, Workbook, Sheet, OutFile, "Meta", Path.Combine(Folder, "log.txt"), 1)
        Return OutFile
    End Function

    <Fact>
    Public Sub MakeBMEcatWritesProductsSkipsIncompleteRowsAndStopsAtMaxRecords()
        Dim Messages As New List(Of String)
        Dim Doc = XDocument.Load(Convert(10, "Products", Messages))
        Dim Products = Doc.Descendants(Ns + "PRODUCT").ToList()
        Assert.Equal({"A-100", "A-300", "A-400"}, Products.Select(Function(p) p.Element(Ns + "SUPPLIER_PID").Value))
        Assert.Equal("C-1", Doc.Root.Element(Ns + "HEADER").Element(Ns + "CATALOG").Element(Ns + "CATALOG_ID").Value)

        Dim First = Products(0)
        Dim Details = First.Element(Ns + "PRODUCT_DETAILS")
        Assert.Equal("4001234567890", Details.Elements(Ns + "INTERNATIONAL_PID").Single(Function(e) e.@type = "ean").Value)
        Assert.Equal("B-100", Details.Element(Ns + "BUYER_PID").Value)
        ' The type attribute and the value are joined so that both and their order are checked in
        ' one assertion.
        Assert.Equal({"GGVS=1201", "ADR=3"}, Details.Elements(Ns + "SPECIAL_TREATMENT_CLASS").Select(Function(e) e.@type & "=" & e.Value))
        Assert.Equal({"steel", "screw"}, Details.Elements(Ns + "KEYWORD").Select(Function(e) e.Value))
        Dim Features = First.Element(Ns + "PRODUCT_FEATURES").Elements(Ns + "FEATURE").ToList()
        Assert.Equal("mm", Features(0).Element(Ns + "FUNIT").Value)
        ' The second feature carries variants; each one is read as supplement:value, e.g. "r:red".
        Assert.Equal({"r:red", "b:blue"}, Features(1).Descendants(Ns + "VARIANT").Select(Function(v) v.Element(Ns + "SUPPLIER_AID_SUPPLEMENT").Value & ":" & v.Element(Ns + "FVALUE").Value))
        Assert.Equal("C62", First.Element(Ns + "PRODUCT_ORDER_DETAILS").Element(Ns + "ORDER_UNIT").Value)
        Dim Prices = First.Elements(Ns + "PRODUCT_PRICE_DETAILS").Select(Function(d) d.Element(Ns + "PRODUCT_PRICE"))
        Assert.Equal({"1:10.00:net_list", "10:9.00:net_list", "1:12.50:Null"}, Prices.Select(Function(p) p.Element(Ns + "LOWER_BOUND").Value & ":" & p.Element(Ns + "PRICE_AMOUNT").Value & ":" & p.@price_type))
        Assert.Equal("a100.jpg", First.Element(Ns + "MIME_INFO").Element(Ns + "MIME").Element(Ns + "MIME_SOURCE").Value)
        Assert.Equal({"A-300", "A-400"}, First.Elements(Ns + "PRODUCT_REFERENCE").Select(Function(r) r.Element(Ns + "PROD_ID_TO").Value))
        ' A non-numeric bound "x" is written unchanged rather than rejected.
        Assert.Equal({"1", "x"}, Products(2).Descendants(Ns + "LOWER_BOUND").Select(Function(b) b.Value))

        ' The count in this message reflects the products actually written, after skipping.
        Assert.Contains(Messages, Function(m) m.StartsWith("Writing 3 items in "))
        Assert.Equal("conversion_done", Messages.Last())
        Dim Log = File.ReadAllText(Path.Combine(Folder, "log.txt"))
        ' The log lists errors after an "Errors: " line, followed by a CRLF.
        Assert.Contains("Errors: " & vbCrLf & "Record 1 skipped.  Field: DESCRIPTION_SHORT.", Log)

        ' MaxRecords 1 caps the output at one product even though three qualify. The same out.xml
        ' is overwritten.
        Dim Limited = XDocument.Load(Convert(1, "Products", New List(Of String)))
        Assert.Single(Limited.Descendants(Ns + "PRODUCT"))
    End Sub

    <Fact>
    Public Sub MakeBMEcatRefusesSheetWithoutRequiredColumns()
        Dim Messages As New List(Of String)
        Dim OutFile = Convert(10, "Incomplete", Messages)
        Assert.Equal("Input file does not meet minimal requirements. Exiting.", Messages.Last())
        ' The missing output file proves the converter stops before writing anything.
        Assert.False(File.Exists(OutFile))
    End Sub

    <Fact>
    Public Sub GetXMLMetaDataBuildsHeaderFromSecondRowOn()
        Dim Header = New BMEcatConverter().GetXMLMetaData(Workbook, "Meta")
        ' Sections appear in the order CATALOG, BUYER, SUPPLIER, and the date and time sit inside
        ' DATETIME type="generation_date".
        Assert.Equal("<HEADER><CATALOG><LANGUAGE>deu</LANGUAGE><CATALOG_ID>C-1</CATALOG_ID><CATALOG_VERSION>1.0</CATALOG_VERSION><CATALOG_NAME>Fasteners</CATALOG_NAME>" &
                     "<DATETIME type=""generation_date""><DATE>2026-12-15</DATE><TIME>10:00:00</TIME></DATETIME><CURRENCY>EUR</CURRENCY></CATALOG>" &
                     "<BUYER><BUYER_ID>B-1</BUYER_ID><BUYER_NAME>Buyer Ltd</BUYER_NAME></BUYER><SUPPLIER><SUPPLIER_NAME>Supplier Ltd</SUPPLIER_NAME></SUPPLIER></HEADER>", Header)
        ' The metadata dictionary must hold no FORMAT key.
        Assert.False(New BMEcatConverter().GetMetaData(Workbook, "Meta").ContainsKey("FORMAT"))
    End Sub

    <Fact>
    Public Sub GetRecordSetReadsNamedSheetWithHeaderRow()
        Dim Table = New BMEcatConverter().GetRecordSet(Workbook, "Incomplete")
        ' The third header cell is empty, so AsDataSet names that column "Column" plus its index,
        ' giving "Column2".
        Assert.Equal({"SUPPLIER_PID", "DESCRIPTION_SHORT", "Column2", "PRICE_1_PRICE_AMOUNT"}, Table.Columns.Cast(Of Data.DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(1, Table.Rows.Count)
        ' A value in an unnamed column is still read.
        Assert.Equal("x", Table.Rows(0)(2).ToString)
    End Sub

    <Fact>
    Public Sub ComplexFieldsAndDefaults()
        Dim Converter As New BMEcatConverter
        Dim Fields As Dictionary(Of String, String) = Converter.GetComplexFieldData("a:1|b|c:3", "|", ":")
        ' Parts are split on "|" and then on ":". The part "b" has no ":", so it lands under key
        ' "1" with "b" as its value. Keys keep input order.
        Assert.Equal({"a=1", "1=b", "c=3"}, Fields.Select(Function(f) f.Key & "=" & f.Value))
        Assert.Equal("Null", Converter.CheckValue("", "Null"))
        Assert.Equal("x", Converter.CheckValue("x", "Null"))
        ' CheckZeroValue replaces only "0" with the default; "10" passes through.
        Assert.Equal("1", Converter.CheckZeroValue("0", "1"))
        Assert.Equal("10", Converter.CheckZeroValue("10", "1"))
    End Sub

End Class
