Imports ExcelDataReader
Imports System.Xml
Imports System.IO
Imports System.Text
Imports BMEcatConverterClassLib.BMEcatConverter
Imports System.Data
Imports BMEcatConverterClassLib.EventLogger

''' <summary>
''' Class for building BMEcat-XML from metadata and productdata in a two dimensional table (e.g. xlsx)
''' </summary>
Public Class BMEcatConverter

    ''' <summary>
    ''' Every progress and status message of the converter is set on this logger through WriteLog.
    ''' It is declared WithEvents so that handlers on it can be attached with Handles clauses.
    ''' </summary>
    Public WithEvents Logger As EventLogger = New EventLogger

    ''' <summary>
    ''' All messages pass through this one place by setting Logger.Info. Nothing here writes to a
    ''' file; only the end of MakeBMEcat appends to the log file.
    ''' </summary>
    Public Sub WriteLog(ByVal Strg As String)
        Logger.Info = Strg
    End Sub

    ''' <summary>
    ''' Reads a sheet of an xlsx-Table into a datatable
    ''' </summary>
    ''' <param name="InFile">The input file</param>
    ''' <param name="SheetName">The name of the sheet containing the productdata</param>
    ''' <returns>The datatable containing the productdata</returns>
    Public Function GetRecordSet(InFile As String, SheetName As String) As DataTable 'Datensätze einlesen
        ' ExcelDataReader needs the code-page encodings registered on .NET Core/.NET to read
        ' workbooks that use legacy encodings, so this must run before the reader is created.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        Dim Reader As IExcelDataReader
        ' The workbook is opened read-only, and the whole file is read, not just the requested
        ' sheet.
        Reader = ExcelReaderFactory.CreateReader(File.Open(InFile, FileMode.Open, FileAccess.Read))
        Dim tableCollection As DataTableCollection
        ' AsDataSet loads every sheet of the workbook into memory at once. UseHeaderRow makes the
        ' first row of each sheet the column names, so data rows start at index 0 and cells can be
        ' looked up by header text, as MakeBMEcat does with Item("SUPPLIER_PID").
        tableCollection = ExcelDataReader.ExcelDataReaderExtensions.AsDataSet(Reader, New ExcelDataSetConfiguration() With {.ConfigureDataTable = Function(__) New ExcelDataTableConfiguration() With {.UseHeaderRow = True}}).Tables

        Dim sheet As DataTable

        ' The sheet is chosen by name only after all sheets have been loaded.
        sheet = tableCollection(SheetName)
        ' The DataTable is already fully filled, so it stays usable after the reader is closed.
        Reader.Close()

        ' The result is returned by assigning to the function name.
        GetRecordSet = sheet

    End Function


    ''' <summary>
    ''' Read metadata from an xlsx-Table into XML
    ''' </summary>
    ''' <param name="InFile">Injut file</param>
    ''' <param name="TableName">The sheet-name containing the metadata</param>
    ''' <returns>XML as a string</returns>
    Public Function GetXMLMetaData(InFile As String, TableName As String) As String
        ' Builds a standalone document whose root is HEADER. Only its OuterXml string leaves this
        ' method; MakeBMEcat splices that text between the BMECAT opening tag and T_NEW_CATALOG.
        Dim Doc As New XmlDocument
        Dim KeyCollection As Dictionary(Of String, String) = New Dictionary(Of String, String) 'Collection von Key-Value-Pairs

        ' The order of these three arrays decides the order of the output elements, not the row
        ' order in the sheet. Sheet keys that appear in none of them are ignored.
        Dim MetaKeys As String() = {"LANGUAGE", "CATALOG_ID", "CATALOG_VERSION", "CATALOG_NAME", "DATE", "TIME", "CURRENCY"}
        Dim BuyerNodeKeys() As String = {"BUYER_ID", "BUYER_NAME"}
        Dim SupplierNodeKeys() As String = {"SUPPLIER_NAME"}

        Dim currentAttr As XmlAttribute
        Dim CatalogNode, header, BuyerNode, SupplierNode, DateTimeNode, DateTimeNodeChild As XmlElement


        ' This reads the workbook a second time through GetMetaData and GetRecordSet.
        KeyCollection = GetMetaData(InFile, TableName)

        header = Doc.CreateElement("HEADER")
        Doc.AppendChild(header)
        CatalogNode = Doc.CreateElement("CATALOG")
        BuyerNode = Doc.CreateElement("BUYER")
        SupplierNode = Doc.CreateElement("SUPPLIER")
        DateTimeNode = Doc.CreateElement("DATETIME")
        currentAttr = Doc.CreateAttribute("type")
        currentAttr.Value = "generation_date"
        DateTimeNode.SetAttributeNode(currentAttr)

        ' The outer loop walks the wanted names and the inner loop walks every sheet key,
        ' comparing after Trim, so a key cell " CATALOG_ID " still matches.
        For Each element In MetaKeys
            For Each Key In KeyCollection.Keys
                If Trim(Key) = element Then
                    ' DATE and TIME are not written directly under CATALOG; both become children
                    ' of the single shared DATETIME element.
                    If element = "DATE" Then
                        DateTimeNodeChild = Doc.CreateElement(element)
                        DateTimeNodeChild.InnerText = Trim(KeyCollection.Item(Key))
                        DateTimeNode.AppendChild(DateTimeNodeChild)
                        ' AppendChild on a node that is already a child of CatalogNode moves it to
                        ' the end instead of adding a copy. With both DATE and TIME present,
                        ' DATETIME holds DATE then TIME and sits after CATALOG_NAME and before
                        ' CURRENCY. If neither key exists, no DATETIME element is written.
                        CatalogNode.AppendChild(DateTimeNode)
                    ElseIf element = "TIME" Then
                        DateTimeNodeChild = Doc.CreateElement(element)
                        DateTimeNodeChild.InnerText = Trim(KeyCollection.Item(Key))
                        DateTimeNode.AppendChild(DateTimeNodeChild)
                        CatalogNode.AppendChild(DateTimeNode)
                    Else
                        ' Every other catalog key becomes an element named after the key, holding
                        ' the trimmed value. A value of "Null" from GetMetaData is written as that
                        ' literal text.
                        Dim newMetaElement As XmlElement = Doc.CreateElement(element)
                        newMetaElement.InnerText = Trim(KeyCollection.Item(Key))
                        CatalogNode.AppendChild(newMetaElement)
                    End If
                End If
            Next
        Next

        ' Buyer keys are matched the same way. BUYER and SUPPLIER are appended below even when no
        ' matching key was found, so they may be empty.
        For Each element In BuyerNodeKeys
            For Each Key In KeyCollection.Keys
                If Trim(Key) = element Then
                    Dim newMetaElement As XmlElement = Doc.CreateElement(element)
                    newMetaElement.InnerText = Trim(KeyCollection.Item(Key))
                    BuyerNode.AppendChild(newMetaElement)
                End If
            Next
        Next

        For Each element In SupplierNodeKeys
            For Each Key In KeyCollection.Keys
                If Trim(Key) = element Then
                    Dim newMetaElement As XmlElement = Doc.CreateElement(element)
                    newMetaElement.InnerText = Trim(KeyCollection.Item(Key))
                    SupplierNode.AppendChild(newMetaElement)
                End If
            Next
        Next


        ' The order inside HEADER is fixed as CATALOG, BUYER, SUPPLIER.
        header.AppendChild(CatalogNode)
        header.AppendChild(BuyerNode)
        header.AppendChild(SupplierNode)
        ' The document has no declaration node, so the string starts directly with <HEADER> and
        ' can be embedded in the larger file.
        GetXMLMetaData = Doc.OuterXml


    End Function

    ''' <summary>
    ''' Reads metadata from an xlsx-table into a dictionary of key-value-pairs
    ''' </summary>
    ''' <param name="InFile">Inputfile</param> 
    ''' <param name="TableName">Sheet-Name</param>
    ''' <returns>Key-Value-Dictionary</returns>
    Public Function GetMetaData(InFile As String, TableName As String) As Dictionary(Of String, String)

        Dim Sheet As DataTable
        ' Because GetRecordSet uses a header row, the first row of the metadata sheet becomes
        ' column names and is not among the rows.
        Sheet = GetRecordSet(InFile, TableName)
        Dim Meta As Dictionary(Of String, String) = New Dictionary(Of String, String)


        Dim columns As Long
        Dim rows As Long
        Dim i As Int32

        columns = Sheet.Columns.Count
        rows = Sheet.Rows.Count
        WriteLog("Reading Metadata...")
        WriteLog("Records: " & rows)
        WriteLog("Columns: " & columns)

        ' The loop starts at index 1, so the first row under the header row (index 0) is not
        ' added. With fewer than two rows the dictionary stays empty.
        For i = 1 To rows - 1

            ' Column 0 is the key and column 1 the value, and empty cells become "Null". Add
            ' throws on a repeated key, for example two rows with the same key or two blank key
            ' cells that both map to "Null", and that ends the metadata read.
            Meta.Add(CheckValue(Sheet.Rows(i).Item(0).ToString, "Null"), CheckValue(Sheet.Rows(i).Item(1).ToString, "Null"))

        Next i

        GetMetaData = Meta

    End Function

    ''' <summary>
    ''' Gets keys and values from a block of string, a seperator seperator and an inner seperator
    ''' </summary>
    ''' <param name="InsertedString">The blog of string</param>
    ''' <param name="OuterSeparator">Outer seperator</param>
    ''' <param name="InnerSeperator">Inner seperator</param>
    ''' <returns>Dictionary containing keys and valesof type object. Cast as dictionary(Of String, String)</returns>
    Public Function GetComplexFieldData(ByVal InsertedString As String, OuterSeparator As String, InnerSeperator As String)
        'Key-Value-Pairs in Produktdatenstring auflösen und in temporärer Collection abspeichern

        On Error Resume Next
        ' Under On Error Resume Next a failing Add is skipped and the loop goes on. When a key
        ' repeats, the first occurrence wins: "a=1|a=2" yields only a→1.
        Dim FieldDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim Pairs As Array

        ' VB Split treats the separator as a whole string rather than a set of characters, so each
        ' piece lies between two full separator occurrences.
        Pairs = Microsoft.VisualBasic.Split(InsertedString, OuterSeparator)
        Dim ubound, i, lbound As Integer
        Dim tempArray As Array

        lbound = Microsoft.VisualBasic.LBound(Pairs)
        ubound = Microsoft.VisualBasic.UBound(Pairs)

        For i = lbound To ubound
            tempArray = Split(Pairs(i), InnerSeperator)
            ' When the inner separator is "", VB Split returns the whole piece as a single
            ' element, so control always reaches the Else branch. Callers use this to get a plain
            ' list: "a|b" with "|" and "" gives {"0":"a","1":"b"}.
            If Microsoft.VisualBasic.UBound(tempArray) > 0 Then
                ' Only the first two parts are kept: "x=1=2" gives x→1.
                FieldDictionary.Add(tempArray(0), tempArray(1))
            Else
                ' A piece without the inner separator is keyed by its position as text. For
                ' example "5.99" split with " " and ":" gives {"0":"5.99"}. Such a positional key
                ' can collide with a real key like "1", and the later entry is then dropped.
                FieldDictionary.Add(CStr(i), tempArray(0))

            End If

        Next

        ' The function has no As clause, so it returns Object. Callers iterate its Keys and index
        ' it through late binding.
        GetComplexFieldData = FieldDictionary
    End Function


    ''' <summary>
    ''' Main subroutine: Takes an tabular input, converts into XML. 
    ''' </summary>
    ''' <param name="MaxRecords">Limit: Maximal number of items to be written to xml-file.</param>
    ''' <param name="InFile">Input file: The full path to an .xlsx-file.</param>
    ''' <param name="TableName">The sheet name containing the productdata</param>
    ''' <param name="OutFile">Output file destination</param>
    ''' <param name="MetaDataTable">Tablename of metadataa sheet</param>
    ''' <param name="LogFile">Full path to logfile</param>
    ''' <param name="Modulo">Modulo for status message. Every modulotest record a status line in the log-file is written</param>
    Public Sub MakeBMEcat(MaxRecords As Integer, InFile As String, TableName As String, OutFile As String, MetaDataTable As String, LogFile As String, Modulo As Integer)

        Dim i As Long
        Dim CurrentNodeValue As String
        Dim currentNodeKey As String
        Dim IsEmptyRecord As Boolean

        ' Each of these columns must exist in the product sheet, or the run stops. A row with any
        ' of them empty is skipped and reported in Errors.
        Dim SupplierKeys As String() = {"SUPPLIER_PID", "DESCRIPTION_SHORT", "SPECIAL_TREATMENT_CLASS", "PRICE_1_PRICE_AMOUNT"}
        Dim BadFields As Dictionary(Of String, String)
        Dim Errors As String = ""
        Dim CurrentKey As String

        Dim BeginTime As DateTime = Now()

        Dim Meta As String

        ' Metadata is read first, so a failure here happens before the output file is deleted or
        ' created.
        Meta = GetXMLMetaData(InFile, MetaDataTable)

        Dim TmpTime As DateTime
        Dim seconds As Double
        Dim LogText As String
        Dim ProcessedRecords As Double

        'Product Hauptknoten
        Dim currentAttr As XmlAttribute
        ' Slot 0 serves as a scratch variable for each new child element. Once an element is
        ' appended it stays in the tree even after the slot is overwritten.
        Dim NodeArray(10) As XmlElement 'XML Elements array helper
        Dim product, ProductDetails, BuyerPrices, ProductOrderDetails, EANPID, BuyerPID, MimeInfo, Mime, AgreementRef, SpecialTreatment, Keywords, ProductFeatures, ProductPrice As XmlElement
        Dim FeatureNode, FVARIANTS, FVARIANT As XmlElement

        'Sonstiges
        Dim CurrentKeyCollection As Dictionary(Of String, String)

        'Hauptproduktfelder
        Dim OrderUnitKeys As String() = {"ORDER_UNIT", "CONTENT_UNIT", "NO_CU_PER_OU", "PRICE_QUANTITY", "QUANTITY_MIN", "QUANTITY_INTERVAL", "QUANTITY_MAX"}
        ' The order of this array is the order of the PRODUCT_DETAILS children in the output.
        Dim ProductDetailsKeys As String() = {"DESCRIPTION_SHORT", "DESCRIPTION_LONG", "EAN", "BUYER_PID", "MANUFACTURER_PID", "MANUFACTURER_NAME", "ERP_GROUP_BUYER", "DELIVERY_TIME", "SPECIAL_TREATMENT_CLASS", "KEYWORDS", "REMARKS", "PRODUCT_ORDER", "AGREEMENT_IDREF", "PRODUCT_TYPE", "PRODUCT_CATEGORY"}
        Dim FeatureKeys As String() = {"REFERENCE_FEATURE_SYSTEM_NAME", "REFERENCE_FEATURE_GROUP_NAME"}
        ' PRICE_AMOUNT and LOWER_BOUND are taken from the parsed price string. The other keys are
        ' read from columns named PRICE_n_<key>.
        Dim PriceKeys As String() = {"PRICE_AMOUNT", "PRICE_CURRENCY", "TAX", "PRICE_FACTOR", "LOWER_BOUND", "TERRITORY"}

        Dim KeyPos As Integer = 0

        '--------------------------------------------------------------
        '------------------OUTPUT-SECTION------------------------------
        '--------------------------------------------------------------

        Dim Sheet As DataTable
        Dim columns As Integer
        Dim rows As Long
        Dim z As Integer = 0
        Dim writer As StreamWriter

        WriteLog("Reading Productdata...")
        Sheet = GetRecordSet(InFile, TableName)
        columns = Sheet.Columns.Count
        rows = Sheet.Rows.Count

        'testen, ob essentiellen daten vorhanden sind, um Prozess ggf abzubrechen
        WriteLog("Columns: " & columns.ToString)
        WriteLog("Records: " & rows.ToString)

        ' The comparison is exact and case-sensitive. Since DataTable column names are unique, z
        ' reaches 4 only if every required name is present.
        For Each column In Sheet.Columns
            For Each CurrentKey In SupplierKeys
                If column.ColumnName = CurrentKey Then
                    z = z + 1
                End If
            Next
        Next
        ' The method leaves before touching the output file; the only trace is the log message.
        If z < SupplierKeys.Length Then
            WriteLog("Input file does not meet minimal requirements. Exiting.")
            Exit Sub
        End If
        ' Any existing output is removed first, so the append-mode writer below starts from an
        ' empty file.
        If File.Exists(OutFile) Then Kill(OutFile)
        writer = New StreamWriter(OutFile, True)
        ' The prolog, DOCTYPE and root are written as literal text, followed by the HEADER string
        ' and the opening T_NEW_CATALOG. Products are then streamed one string at a time and the
        ' tags are closed at the end, so the whole catalog is never held in memory. Product
        ' elements carry no namespace, so in the final text they fall under the default namespace
        ' declared on BMECAT.
        writer.Write("<?xml version=""1.0"" encoding=""UTF-8""?><!DOCTYPE BMECAT SYSTEM ""https://www.sepia.de/bmecat/bmecat_2005_tnc.dtd""><BMECAT version=""2005"" xmlns=""http://www.bmecat.org/bmecat/2005fd"">" & Meta & "<T_NEW_CATALOG>")


        For i = 0 To rows - 1
            ' BadFields is created fresh for each row so that errors from earlier rows do not
            ' carry over.
            BadFields = New Dictionary(Of String, String)
            For Each column In Sheet.Columns

                For Each CurrentKey In SupplierKeys

                    If CurrentKey = column.ColumnName Then

                        ' A required cell counts as empty when it is "" or the literal text
                        ' "Null", because CheckValue maps "" to "Null". The second CheckValue call
                        ' uses "NULL", so the error text shows NULL for a blank cell and Null for
                        ' a literal one.
                        If CheckValue(Sheet.Rows(i).Item(CurrentKey).ToString, "Null") = "Null" Then
                            IsEmptyRecord = True
                            BadFields.Add(column.ColumnName, CheckValue(Sheet.Rows(i).Item(CurrentKey).ToString, "NULL"))
                        End If
                    End If

                Next
            Next

            'SupplierKeys

            If IsEmptyRecord = True Then 'Checken, ob kein Key-Value in einem der Lieferantenschlüssel leer ist
                For Each Key In BadFields.Keys
                    ' ProcessedRecords is increased for every row, skipped or written, so at this
                    ' point it equals the zero-based data row index i.
                    Errors = Errors & "Record " & ProcessedRecords & " skipped.  Field: " & Key & ". Bad value: " & BadFields.Item(Key) & vbNewLine
                Next
                BadFields = Nothing
                ' IsEmptyRecord is declared outside the loop, so it must be reset here or every
                ' following row would be skipped.
                IsEmptyRecord = False
            Else

                '---------------------------Produkten/Einzeldatensatz einlesen und reinschreiben---------------------------
                Dim Products As New XmlDocument()
                ' Each row gets its own XmlDocument. The PRODUCT element is built in it,
                ' serialized, and then discarded.
                product = Products.CreateElement("PRODUCT")

                'Lieferantenknoten
                CurrentNodeValue = "SUPPLIER_PID"
                NodeArray(0) = Products.CreateElement(CurrentNodeValue)
                ' SUPPLIER_PID is a required column that passed the empty check, so a real value
                ' is written here.
                NodeArray(0).InnerText = If(Sheet.Columns.Contains(CurrentNodeValue), CheckValue(Sheet.Rows(i).Item(CurrentNodeValue).ToString, "Null"), "Null")
                product.AppendChild(NodeArray(0))

                'Product_Details

                ProductDetails = Products.CreateElement("PRODUCT_DETAILS")
                ' PRODUCT_FEATURES is appended now but filled later. In the output it therefore
                ' sits right after PRODUCT_DETAILS, ahead of PRODUCT_ORDER_DETAILS and the price
                ' blocks.
                product.AppendChild(ProductDetails)

                'Product Features

                ProductFeatures = Products.CreateElement("PRODUCT_FEATURES")
                product.AppendChild(ProductFeatures)

                ' A missing column and an empty cell both give "Null". Either way the key produces
                ' no element.
                For Each Key In ProductDetailsKeys

                    'Wert aus Datenblatt zuweisen
                    CurrentNodeValue = If(Sheet.Columns.Contains(Key), CheckValue(Sheet.Rows(i).Item(Key).ToString, "Null"), "Null")

                    'finde Keys, zu denen ein Value existiert
                    If CurrentNodeValue <> "Null" Then
                        If Key = "SPECIAL_TREATMENT_CLASS" Then
                            CurrentNodeValue = CheckValue(Sheet.Rows(i).Item(Key).ToString, "Null")
                            ' The value is split on "|" and then "=". "A=1|B=2" becomes two
                            ' SPECIAL_TREATMENT_CLASS elements: type A with text 1, and type B
                            ' with text 2. A piece without "=" gets its position as its type, so
                            ' "X" gets type "0".
                            CurrentKeyCollection = GetComplexFieldData(CurrentNodeValue, "|", "=")
                            For Each CurrentKey In CurrentKeyCollection.Keys
                                SpecialTreatment = Products.CreateElement(Key)
                                SpecialTreatment.InnerText = Trim(CurrentKeyCollection(CurrentKey))
                                currentAttr = Products.CreateAttribute("type")
                                currentAttr.InnerText = Trim(CurrentKey)
                                SpecialTreatment.SetAttributeNode(currentAttr)
                                ProductDetails.AppendChild(SpecialTreatment)
                            Next
                        ElseIf Key = "KEYWORDS" Then
                            CurrentNodeValue = CheckValue(Sheet.Rows(i).Item(Key).ToString, "Null")
                            ' The empty inner separator turns each "|" piece into its own KEYWORD:
                            ' "a|b" gives KEYWORD a and KEYWORD b.
                            CurrentKeyCollection = GetComplexFieldData(CurrentNodeValue, "|", "")
                            For Each CurrentKey In CurrentKeyCollection.Keys
                                Keywords = Products.CreateElement("KEYWORD")
                                Keywords.InnerText = Trim(CurrentKeyCollection(CurrentKey))
                                ProductDetails.AppendChild(Keywords)
                            Next
                        ElseIf Key = "BUYER_PID" Then
                            BuyerPID = Products.CreateElement(Key)
                            BuyerPID.InnerText = CurrentNodeValue
                            currentAttr = Products.CreateAttribute("type")
                            currentAttr.InnerText = "buyer_specific"
                            BuyerPID.SetAttributeNode(currentAttr)
                            ProductDetails.AppendChild(BuyerPID)
                        ElseIf Key = "EAN" Then
                            ' The EAN column is written as INTERNATIONAL_PID with type ean rather
                            ' than under its own name.
                            EANPID = Products.CreateElement("INTERNATIONAL_PID")
                            EANPID.InnerText = CurrentNodeValue
                            currentAttr = Products.CreateAttribute("type")
                            currentAttr.InnerText = "ean"
                            EANPID.SetAttributeNode(currentAttr)

                            ProductDetails.AppendChild(EANPID)
                        ElseIf Key = "AGREEMENT_IDREF" Then
                            ' AGREEMENT_IDREF is nested inside an AGREEMENT_REF wrapper.
                            AgreementRef = Products.CreateElement("AGREEMENT_REF")
                            NodeArray(0) = Products.CreateElement(Key)
                            NodeArray(0).InnerText = CurrentNodeValue
                            AgreementRef.AppendChild(NodeArray(0))
                            ProductDetails.AppendChild(AgreementRef)
                        Else
                            ' Any other details key becomes an element named after its column,
                            ' holding the cell text unchanged.
                            NodeArray(0) = Products.CreateElement(Key)
                            NodeArray(0).InnerText = CurrentNodeValue
                            ProductDetails.AppendChild(NodeArray(0))
                        End If
                    End If

                Next

                'Product-Order-Details

                ProductOrderDetails = Products.CreateElement("PRODUCT_ORDER_DETAILS")
                product.AppendChild(ProductOrderDetails)
                ' Order fields go under PRODUCT_ORDER_DETAILS in array order, and empty ones are
                ' left out.
                For Each Key In OrderUnitKeys

                    'Wert aus Datenblatt zuweisen
                    CurrentNodeValue = If(Sheet.Columns.Contains(Key), CheckValue(Sheet.Rows(i).Item(Key).ToString, "Null"), "Null")
                    If CurrentNodeValue <> "Null" Then
                        MimeInfo = Products.CreateElement(Key)
                        MimeInfo.InnerText = CurrentNodeValue
                        ProductOrderDetails.AppendChild(MimeInfo)
                    End If
                Next

                ' There are two price slots, and slot n reads columns prefixed PRICE_n_. Slot 1's
                ' amount is required; slot 2 is written only when PRICE_2_PRICE_AMOUNT has a
                ' value.
                For KeyPos = 1 To 2

                    currentNodeKey = "PRICE_" & KeyPos & "_PRICE_AMOUNT"
                    CurrentNodeValue = If(Sheet.Columns.Contains(currentNodeKey), CheckValue(Sheet.Rows(i).Item(currentNodeKey).ToString, "Null"), "Null")

                    If CurrentNodeValue <> "Null" Then
                        ' The amount cell is split on spaces, then on ":" into lower bound and
                        ' amount. "10:5.99 50:4.99" gives {10→5.99, 50→4.99} and so two price
                        ' blocks. "5.99" gives {0→5.99}.
                        CurrentKeyCollection = GetComplexFieldData(CurrentNodeValue, " ", ":")
                        For Each CurrentKey In CurrentKeyCollection.Keys
                            ' A new block is made for each tier. Dates, price type and the other
                            ' price fields come from the same slot columns and are repeated in
                            ' every tier.
                            BuyerPrices = Products.CreateElement("PRODUCT_PRICE_DETAILS")

                            'Valid Start Date Subnode
                            NodeArray(0) = Products.CreateElement("VALID_START_DATE")
                            currentNodeKey = "PRICE_" & KeyPos & "_VALID_START_DATE"
                            ' Unlike the details fields, a missing or empty date is still written,
                            ' as the text "Null".
                            NodeArray(0).InnerText = If(Sheet.Columns.Contains(currentNodeKey), CheckValue(Sheet.Rows(i).Item(currentNodeKey).ToString, "Null"), "Null")
                            BuyerPrices.AppendChild(NodeArray(0))
                            'Valid End Date Subnode
                            NodeArray(0) = Products.CreateElement("VALID_END_DATE")
                            currentNodeKey = "PRICE_" & KeyPos & "_VALID_END_DATE"
                            NodeArray(0).InnerText = If(Sheet.Columns.Contains(currentNodeKey), CheckValue(Sheet.Rows(i).Item(currentNodeKey).ToString, "Null"), "Null")
                            BuyerPrices.AppendChild(NodeArray(0))
                            'Product Price
                            ProductPrice = Products.CreateElement("PRODUCT_PRICE")

                            'price_type attr
                            currentAttr = Products.CreateAttribute("price_type")
                            currentNodeKey = "PRICE_" & KeyPos & "_price_type"
                            currentAttr.InnerText = If(Sheet.Columns.Contains(currentNodeKey), CheckValue(Sheet.Rows(i).Item(currentNodeKey).ToString, "Null"), "Null")
                            ProductPrice.SetAttributeNode(currentAttr)
                            ' CurrentNodeValue is reused here as the loop variable and holds the
                            ' price key name, not a cell value.
                            For Each CurrentNodeValue In PriceKeys

                                If CurrentNodeValue = "PRICE_AMOUNT" Then
                                    'CurrentKey =  Price_Amount, CurrentNodeValue = "PRICE_AMOUNT". PRICE_AMOUNT muss aber separat ermittelt werden
                                    NodeArray(0) = Products.CreateElement("PRICE_AMOUNT")
                                    NodeArray(0).InnerText = Trim(CurrentKeyCollection(CurrentKey))
                                    ProductPrice.AppendChild(NodeArray(0))
                                ElseIf CurrentNodeValue = "LOWER_BOUND" Then

                                    NodeArray(0) = Products.CreateElement("LOWER_BOUND")
                                    ' The tier's key becomes the lower bound, and CheckZeroValue
                                    ' turns a key of "0" into "1". An untiered "5.99" therefore
                                    ' yields LOWER_BOUND 1 and PRICE_AMOUNT 5.99, while "10:5.99"
                                    ' yields LOWER_BOUND 10.
                                    NodeArray(0).InnerText = CheckZeroValue(Trim(CurrentKey), "1")
                                    ProductPrice.AppendChild(NodeArray(0))
                                Else
                                    'Alle anderen Preisknoten auselektieren
                                    NodeArray(0) = Products.CreateElement(CurrentNodeValue)
                                    currentNodeKey = "PRICE_" & KeyPos & "_" & CurrentNodeValue
                                    'Wert aus Datenblatt zuweisen
                                    NodeArray(0).InnerText = If(Sheet.Columns.Contains(currentNodeKey), CheckValue(Sheet.Rows(i).Item(currentNodeKey).ToString, "Null"), "Null")
                                    'Unterknoten an Price-Node anhängen

                                    ProductPrice.AppendChild(NodeArray(0))
                                End If
                            Next
                            'Price-Node an Price-Details-Node anhängen

                            BuyerPrices.AppendChild(ProductPrice)
                            'Price-Detail-Nodes an Product-Node anhängen

                            product.AppendChild(BuyerPrices)
                        Next

                    End If
                Next

                Dim NodeName As String

                'Feature Group 1
                NodeName = "REFERENCE_FEATURE_SYSTEM_NAME"
                ' The reference feature system and group elements are added only when their cells
                ' have a value.
                CurrentNodeValue = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                If CurrentNodeValue <> "Null" Then

                    NodeArray(0) = Products.CreateElement(NodeName)
                    NodeArray(0).InnerText = CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null")
                    ProductFeatures.AppendChild(NodeArray(0))

                End If

                NodeName = "REFERENCE_FEATURE_GROUP_NAME"
                CurrentNodeValue = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                If CurrentNodeValue <> "Null" Then

                    NodeArray(0) = Products.CreateElement(NodeName)
                    NodeArray(0).InnerText = CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null")
                    ProductFeatures.AppendChild(NodeArray(0))

                End If

                NodeName = "REFERENCE_FEATURE_GROUP_ID2"
                CurrentNodeValue = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                If CurrentNodeValue <> "Null" Then

                    NodeArray(0) = Products.CreateElement(NodeName)
                    NodeArray(0).InnerText = CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null")
                    ProductFeatures.AppendChild(NodeArray(0))

                End If

                ' Up to ten features are read, FEATURE_0 through FEATURE_9. This reuses z, which
                ' is no longer needed for the column check.
                For z = 0 To 9

                    currentNodeKey = "FEATURE_" & z & "_VALUE"
                    CurrentNodeValue = If(Sheet.Columns.Contains(currentNodeKey), CheckValue(Sheet.Rows(i).Item(currentNodeKey).ToString, "Null"), "Null")
                    If CurrentNodeValue <> "Null" Then

                        ' The feature value is split on "|" and then ":".
                        CurrentKeyCollection = GetComplexFieldData(CurrentNodeValue, "|", ":")

                        FeatureNode = Products.CreateElement("FEATURE")
                        ProductFeatures.AppendChild(FeatureNode)

                        NodeArray(0) = Products.CreateElement("FNAME")

                        ' FNAME comes from FEATURE_z_NAME and is "Null" if that column is missing
                        ' or empty.
                        NodeArray(0).InnerText = If(Sheet.Columns.Contains("FEATURE_" & z & "_NAME"), CheckValue(Sheet.Rows(i).Item("FEATURE_" & z & "_NAME").ToString, "Null"), "Null")
                        FeatureNode.AppendChild(NodeArray(0))

                        ' The test looks at the raw string, so any ":" turns the whole feature
                        ' into variants. "01:red|blue" gives variants 01→red and 1→blue, where 1
                        ' is the position of the piece.
                        If InStr(CurrentNodeValue, ":") > 0 Then

                            FVARIANTS = Products.CreateElement("VARIANTS")
                            FeatureNode.AppendChild(FVARIANTS)

                            For Each CurrentKey In CurrentKeyCollection.Keys
                                FVARIANT = Products.CreateElement("VARIANT")
                                FVARIANTS.AppendChild(FVARIANT)
                                NodeArray(0) = Products.CreateElement("FVALUE")
                                NodeArray(0).InnerText = Trim(CurrentKeyCollection(CurrentKey))
                                FVARIANT.AppendChild(NodeArray(0))
                                NodeArray(0) = Products.CreateElement("SUPPLIER_AID_SUPPLEMENT")
                                ' Each key becomes the variant's SUPPLIER_AID_SUPPLEMENT and each
                                ' value its FVALUE.
                                NodeArray(0).InnerText = Trim(CurrentKey)
                                FVARIANT.AppendChild(NodeArray(0))
                            Next
                            ' VORDER is appended after all VARIANT elements and is always 1.
                            NodeArray(0) = Products.CreateElement("VORDER")
                            NodeArray(0).InnerText = "1"
                            FVARIANTS.AppendChild(NodeArray(0))
                        Else
                            ' Without ":", each "|" piece becomes one FVALUE directly under
                            ' FEATURE: "red|blue" gives two.
                            For Each CurrentKey In CurrentKeyCollection.Keys
                                NodeArray(0) = Products.CreateElement("FVALUE")
                                NodeArray(0).InnerText = Trim(CurrentKeyCollection(CurrentKey))
                                FeatureNode.AppendChild(NodeArray(0))

                            Next
                        End If

                        ' currentNodeKey is reused here to hold the unit value. FUNIT is added
                        ' only when that value is not empty.
                        currentNodeKey = If(Sheet.Columns.Contains("FEATURE_" & z & "_UNIT"), CheckValue(Sheet.Rows(i).Item("FEATURE_" & z & "_UNIT").ToString, "Null"), "Null")

                        If currentNodeKey <> "Null" Then
                            NodeArray(0) = Products.CreateElement("FUNIT")
                            NodeArray(0).InnerText = (currentNodeKey)
                            FeatureNode.AppendChild(NodeArray(0))

                        End If

                    End If

                Next
                'MIME

                NodeName = "MIME_0_SOURCE"
                CurrentNodeValue = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                ' MIME_INFO is created only when slot 0 has a source. Slots 1 to 4 are then
                ' checked one by one, so a source in slot 3 is ignored if slot 0 is empty.
                If CurrentNodeValue <> "Null" Then

                    MimeInfo = Products.CreateElement("MIME_INFO")
                    product.AppendChild(MimeInfo)

                    For z = 0 To 4
                        NodeName = "MIME_" & z & "_SOURCE"

                        CurrentNodeValue = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                        If CurrentNodeValue <> "Null" Then
                            ' Every MIME gets all five children in a fixed order, and a missing
                            ' part is written as "Null".
                            Mime = Products.CreateElement("MIME")
                            MimeInfo.AppendChild(Mime)
                            NodeArray(0) = Products.CreateElement("MIME_TYPE")
                            NodeName = "MIME_" & z & "_TYPE"
                            NodeArray(0).InnerText = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                            Mime.AppendChild(NodeArray(0))
                            NodeArray(0) = Products.CreateElement("MIME_SOURCE")
                            NodeName = "MIME_" & z & "_SOURCE"
                            NodeArray(0).InnerText = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                            Mime.AppendChild(NodeArray(0))
                            NodeArray(0) = Products.CreateElement("MIME_DESCR")
                            NodeName = "MIME_" & z & "_DESCR"
                            NodeArray(0).InnerText = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                            Mime.AppendChild(NodeArray(0))
                            NodeArray(0) = Products.CreateElement("MIME_ALT")
                            NodeName = "MIME_" & z & "_ALT"
                            NodeArray(0).InnerText = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                            Mime.AppendChild(NodeArray(0))
                            NodeArray(0) = Products.CreateElement("MIME_PURPOSE")
                            NodeName = "MIME_" & z & "_PURPOSE"
                            NodeArray(0).InnerText = If(Sheet.Columns.Contains(NodeName), CheckValue(Sheet.Rows(i).Item(NodeName).ToString, "Null"), "Null")
                            Mime.AppendChild(NodeArray(0))

                        End If
                    Next
                End If


                ' Each of the three reference columns is split on "|". Every id becomes its own
                ' PRODUCT_REFERENCE, and all of them take their type from
                ' PRODUCT_REFERENCE_z_type.
                For z = 1 To 3

                    currentNodeKey = "PRODUCT_REFERENCE_" & z.ToString
                    CurrentNodeValue = If(Sheet.Columns.Contains(currentNodeKey), CheckValue(Sheet.Rows(i).Item(currentNodeKey).ToString, "Null"), "Null")

                    If CurrentNodeValue <> "Null" Then

                        CurrentKeyCollection = GetComplexFieldData(CurrentNodeValue, "|", "")

                        For Each CurrentKey In CurrentKeyCollection.Keys
                            NodeArray(0) = Products.CreateElement("PRODUCT_REFERENCE")

                            currentAttr = Products.CreateAttribute("type")
                            currentNodeKey = "PRODUCT_REFERENCE_" & z.ToString & "_type"
                            currentAttr.InnerText = If(Sheet.Columns.Contains(currentNodeKey), CheckValue(Sheet.Rows(i).Item(currentNodeKey).ToString, "Null"), "Null")
                            NodeArray(0).SetAttributeNode(currentAttr)

                            NodeArray(1) = Products.CreateElement("PROD_ID_TO")
                            NodeArray(1).InnerText = Trim(CurrentKeyCollection(CurrentKey))

                            NodeArray(0).AppendChild(NodeArray(1))
                            product.AppendChild(NodeArray(0))
                        Next

                    End If
                Next

                ' The product is made the document root only so it can be serialized, and it is
                ' written to the file at once.
                Products.AppendChild(product)
                CurrentNodeValue = Products.OuterXml
                writer.Write(CurrentNodeValue)
                ' The product is detached and the document released; the next row builds a new
                ' one.
                Products.RemoveChild(product)
                Products = Nothing
                CurrentNodeValue = ""

                ' This check runs only after a written record, before the increment, and
                ' ProcessedRecords also counts skipped rows. With MaxRecords 3 and row 0 skipped,
                ' rows 1 and 2 are written and the loop stops. With MaxRecords 1 or less, it stops
                ' after the first written product.
                If ProcessedRecords + 1 >= MaxRecords Then
                    Exit For
                End If
            End If
            ' This runs for skipped and written rows alike. It keeps error numbers equal to row
            ' indexes and drives both the limit and the progress log.
            ProcessedRecords = ProcessedRecords + 1

            ' A progress line is written every Modulo rows, skipped ones included; Modulo 100 logs
            ' at 100, 200 and so on.
            If ProcessedRecords Mod Modulo = 0 Then
                TmpTime = Now()
                ' DateDiff with "s" counts whole elapsed seconds.
                seconds = DateDiff("s", BeginTime, TmpTime)
                LogText = "Writing " & ProcessedRecords & " items in " & seconds & " seconds."
                WriteLog(LogText)
            End If

        Next i

        ' The catalog and root are closed both when all rows are done and after an early exit at
        ' MaxRecords.
        writer.Write("</T_NEW_CATALOG></BMECAT>")
        writer.Close()

        TmpTime = Now()
        seconds = DateDiff("s", BeginTime, TmpTime)
        ' Seconds are converted to minutes with one decimal: 95 s becomes 1.6.
        seconds = Math.Round(seconds / 60, 1)

        LogText = "Export completed." & vbNewLine & "Status: Inputfile: " & InFile & vbNewLine & "Output saved in " & OutFile & "." & vbNewLine & "Time elapsed overall: " & seconds & " minutes." & vbNewLine & "Errors: " & vbNewLine & Errors
        WriteLog(LogText)
        ' The log file is opened in append mode, so earlier runs stay in it. The collected skip
        ' errors are written only here.
        Dim LogWriter As StreamWriter = New StreamWriter(LogFile, True)
        LogWriter.Write("Export: " & TmpTime & vbNewLine & LogText)
        LogWriter.Close()
        ' This marker message comes last, after the output and log files are closed.
        WriteLog("conversion_done")

    End Sub

    ''' <summary>
    ''' Checks a value. Returns the given return value if input = 0, otherwise the input.
    ''' </summary>
    ''' <param name="Value">Input value</param>
    ''' <param name="returnvalue">Value returned if input = 0</param>
    ''' <returns>The input value or the given return value</returns>
    Public Function CheckZeroValue(ByVal Value As String, ByVal returnvalue As String) As String
        ' OrElse short-circuits, so CDbl runs only on numeric text. "0" and "0.00" return
        ' returnvalue, "10" returns "10", and non-numeric text such as "abc" or "" is returned
        ' unchanged.
        If Not IsNumeric(Value) OrElse CDbl(Value) <> 0.0 Then
            returnvalue = Value
        End If
        CheckZeroValue = returnvalue
    End Function

    ''' <summary>
    ''' Check a value. Returns a default value, if input is empty.
    ''' </summary>
    ''' <param name="Value">Input value</param>
    ''' <param name="DefaultValue">Defaultvalue if input is empty</param>
    ''' <returns>String</returns>
    Public Function CheckValue(ByVal Value As String, ByVal DefaultValue As String) As String

        '0 is for datasets where the standard value is numeric and an empty string cannot be set by Excel. Only use, if it mathches with the 
        'default values of the features

        If Value = "" Then
            ' Only an exactly empty string is replaced; whitespace is kept. Callers compare
            ' against the "Null" sentinel, so a cell whose text is Null is treated the same as an
            ' empty one.
            CheckValue = DefaultValue
        Else
            CheckValue = Value
        End If

    End Function
End Class
