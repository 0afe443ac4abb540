Imports System
Imports System.IO
Imports ceTe.DynamicPDF
Imports ceTe.DynamicPDF.PageElements
Imports ceTe.DynamicPDF.Text
Imports ceTe.DynamicPDF.PageElements.BarCoding

''' <summary>
''' Turns one print stream into a PDF. Every sales record gets one page per page node in the XML
''' template.
''' </summary>
Public Class PrintAtHomePdfGenerator
    Private ReadOnly _logger As Web.ILogger

    Public Sub New(logger As Web.ILogger)
        Document.AddLicense("YOUR-DYNAMICPDF-LICENSE-KEY")

        _logger = logger
    End Sub

    Private Const CLASS_NAME As String = "PrintAtHomePdfGenerator"

    Public Function CreatePdf(ByVal templateDirectory As String, ByVal userLanguageContext As Web.Language.UserLanguageContext, ByRef printStream As PrintStream) As ceTe.DynamicPDF.Document
        '*******************************************************************************
        'Purpose:   Builds the PDF document for the print stream using the XML print
        '           template for the cinema and language.
        'Inputs:    Template directory, user language and the print stream.
        'Returns:   The PDF Document on success.
        '           Nothing when there is no sales data or the document cannot be built.
        '*******************************************************************************

        'When a ticket print stream is being loaded each record is held as
        'a set Page with check in codes replaced with correct values
        'If a concession print stream is being loaded then the concession
        'data is stored in ExtraPrintDetails.  The concession data is added to
        'each record
        Dim ExtraPrintDetails As Hashtable
        Dim SalesDataCollection As New List(Of Hashtable)


        Dim objDocument As ceTe.DynamicPDF.Document = Nothing
        Dim intLoop, intLoop1 As Integer
        Dim PageOrientation As ceTe.DynamicPDF.PageOrientation
        Dim PageSize As ceTe.DynamicPDF.PageSize
        Dim MyNode As Xml.XmlNode, MyAttribute As Xml.XmlAttribute, MarginAttribute As Xml.XmlAttribute
        Dim objXmlDocument As Xml.XmlDocument = Nothing
        Dim TextAreaNodeList As Xml.XmlNodeList, ImageNodeList As Xml.XmlNodeList, BarcodeNodeList As Xml.XmlNodeList
        Dim PdfPage As Page
        Dim Margain As Single
        Dim PrintTextareaBorder As Boolean
        Dim PdfTitle As String = String.Empty, PdfAuthor As String = String.Empty, CinemaId As String = String.Empty

        ' Any exception in here is logged and makes the method return Nothing instead of a
        ' partial document.
        Try
            'Load all sales data into SalesDataCollection
            ExtraPrintDetails = New Hashtable()

            ' Each record is a Hashtable of template keys. Record values take precedence over
            ' the stream-wide details in ExtraPrintDetails.
            LoadSalesData(printStream, ExtraPrintDetails, SalesDataCollection)

            'Proceed only if the Sales Data collection has something to process
            If SalesDataCollection Is Nothing OrElse SalesDataCollection.Count = 0 Then
                ' No sales data means no document at all, not an empty one.
                Return Nothing
            End If

            objDocument = New ceTe.DynamicPDF.Document()

            ' Title and author come from the first record only. The key match ignores case.
            GetHashDataValue(SalesDataCollection(0), "pdfTitle", PdfTitle)
            GetHashDataValue(SalesDataCollection(0), "pdfAuthor", PdfAuthor)

            objDocument.Creator = "visPrintAtHome.aspx"
            objDocument.Author = PdfAuthor
            objDocument.Title = PdfTitle

            If (ExtraPrintDetails.ContainsKey("CinemaID")) Then
                CinemaId = ExtraPrintDetails("CinemaID").ToString()
            End If

            'load the XML template used for construing the PDF
            templateDirectory = LoadXmlTemplate(templateDirectory, userLanguageContext, printStream, objXmlDocument)
            If templateDirectory Is Nothing Then Return Nothing

            'Loop through each individual ticket stream
            'Create a page for each set of elements read from
            'the XML print template
            'Add the pages to the document
            Dim Nodes As Xml.XmlNodeList = objXmlDocument.SelectNodes("pdf/page")

            ' Pages are ordered record by record. For example, 3 tickets and a 2-page template
            ' give 6 pages: ticket 1 pages 1-2, then ticket 2, and so on.
            For Each SalesRecord As Hashtable In SalesDataCollection
                'Load XML Template for each page configured in the template xml
                For intLoop = 0 To Nodes.Count - 1
                    MyNode = Nodes.Item(intLoop)

                    'Get page attributes
                    PageSize = GetPdfPageSize(MyNode.Attributes("size").Value)
                    ' The size and orientation attributes must be present; reading .Value on a
                    ' missing one throws. Unknown values fall back to A4 and Portrait.
                    PageOrientation = GetPdfPageOrientation(MyNode.Attributes("orientation").Value)

                    ' The "margains" spelling is checked before "margins", so it wins when
                    ' both are set.
                    Margain = 0
                    If Not MyNode.Attributes("margains") Is Nothing AndAlso Not String.IsNullOrEmpty(MyNode.Attributes("margains").Value) Then
                        Margain = GetSingleValue(MyNode.Attributes("margains"))
                    ElseIf Not MyNode.Attributes("margins") Is Nothing AndAlso Not String.IsNullOrEmpty(MyNode.Attributes("margins").Value) Then
                        Margain = GetSingleValue(MyNode.Attributes("margins"))
                    End If

                    ' Borders are drawn only when textareaborders is "Y", in any case. Any
                    ' other value, or no attribute, turns them off.
                    PrintTextareaBorder = GetBooleanValue(MyNode.Attributes("textareaborders"))

                    'Define the PDF page
                    PdfPage = New Page(PageSize, PageOrientation, Margain)

                    'Create images
                    ImageNodeList = MyNode.SelectNodes("image")
                    ' Elements are added in this order, so text is drawn over barcodes and
                    ' barcodes over images.
                    BuildPdfImages(templateDirectory, ImageNodeList, SalesRecord, PdfPage)

                    'Create barcodes
                    BarcodeNodeList = MyNode.SelectNodes("barcode")
                    BuildPdfBarcodes(BarcodeNodeList, SalesRecord, PdfPage)

                    'Create text areas
                    TextAreaNodeList = MyNode.SelectNodes("textarea")
                    BuildPdfTextAreas(TextAreaNodeList, SalesRecord, PrintTextareaBorder, PdfPage)

                    'Add page to the document
                    objDocument.Pages.Add(PdfPage)
                Next
            Next
        Catch ex As Exception
            objDocument = Nothing
            _logger.LogMessage(ex.ToString())
        End Try
        Return objDocument
    End Function

    ''' <summary>
    ''' Ticket streams are split on "|" with one record per ticket. Other streams are split on
    ''' "^". Fields are "~"-separated key=value pairs.
    ''' </summary>
    Private Sub LoadSalesData(ByVal PrintStream As PrintStream, ByRef ExtraPrintDetails As Hashtable, ByRef SalesDataCollection As List(Of Hashtable))
        '*******************************************************************************
        'Purpose:   Splits the print stream into sales records.
        'Inputs:    The print stream.
        'Outputs:   The extra print details and a Hashtable for each sales record.
        'Returns:   None
        '*******************************************************************************
        Dim intCount As Integer
        Dim intLoop As Integer
        Dim SalesRecordSeperator, SalesRecord, Key, Value As String
        Dim SalesLine(), TicketDetails(), SalesDetails() As String
        Dim SalesHash As Hashtable

        Dim st As String = String.Empty

        ' With no print stream, the stream details stay empty and no records are produced.
        If Not PrintStream Is Nothing Then
            st = PrintStream.Data
            ExtraPrintDetails.Add("CinemaID", PrintStream.CinemaId)
            ExtraPrintDetails.Add("BookingNumber", PrintStream.BookingNumber)
            ExtraPrintDetails.Add("CustomerEmail", PrintStream.CustomerEmail)
            ExtraPrintDetails.Add("CustomerName", PrintStream.CustomerName)
            ExtraPrintDetails.Add("CustomerAddress1", PrintStream.CustomerAddress1)
            ExtraPrintDetails.Add("CustomerAddress2", PrintStream.CustomerAddress2)
            ExtraPrintDetails.Add("CustomerZipCode", PrintStream.CustomerZipCode)
        End If

        ' Empty stream data adds no records, so CreatePdf returns Nothing.
        If Not String.IsNullOrEmpty(st) Then
            'Extract all records from the print stream
            If PrintStream.IsTicketStream Then
                'When a ticket print stream is being output, every ticket will have the
                'session details.  Therefore each ticket
                'can be concidered a separate sales record
                TicketDetails = st.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)

                For intCount = 0 To TicketDetails.Length - 1
                    SalesHash = New Hashtable()

                    LoadSalesHash(SalesDetails, SalesHash)

                    'Load the ticket line with the ticket name, class and check code
                    LoadSalesHash(TicketDetails(intCount).Split("~"), SalesHash)

                    ' Stream-wide details only fill keys the record lacks; the ticket's own
                    ' values are kept.
                    For Each Key In ExtraPrintDetails.Keys
                        If Not SalesHash.ContainsKey(Key) Then
                            Value = Utility.Nz(ExtraPrintDetails.item(Key), String.Empty)
                            SalesHash.Add(Key, Value)
                        End If
                    Next
                    SalesDataCollection.Add(SalesHash)
                Next
            ElseIf Not PrintStream.IsTicketStream Then
                'The print stream could contain more than one concession
                'The records will be split so that the first and last always contain session details
                SalesRecordSeperator = "^"
                ' The first segment holds session details and the last holds the final item
                ' plus the sales summary. Only the segments between them become records. For
                ' example, "A^B^C^D" gives records for B and C, each merged with A and D.
                SalesLine = st.Split(New String() {SalesRecordSeperator}, StringSplitOptions.RemoveEmptyEntries)
                If SalesLine.Length > 1 Then
                    'Concession records can be output with an Add-on SalesItems
                    SalesDetails = SalesLine(0).Split("~")

                    'The last set of data should hold the last ticket or concession and the sales summary line
                    'Load the last line of stream so it can be manipulated later
                    TicketDetails = SalesLine(SalesLine.Length - 1).Split("~")

                    For intLoop = 1 To SalesLine.Length - 2
                        SalesHash = New Hashtable

                        ' The load order is session, then item, then last segment. A key
                        ' present in several segments ends up as "A|visDelim|B|visDelim|D", so
                        ' the first part always comes from the session segment.
                        LoadSalesHash(SalesDetails, SalesHash)
                        'Convert string values to a Hash Table
                        LoadSalesHash(SalesLine(intLoop).Split("~"), SalesHash)
                        'Load the ticket line with the ticket name, class and check code
                        LoadSalesHash(TicketDetails, SalesHash)

                        For Each Key In ExtraPrintDetails.Keys
                            If Not SalesHash.ContainsKey(Key) Then
                                Value = Utility.Nz(ExtraPrintDetails.item(Key), String.Empty)
                                SalesHash.Add(Key, Value)
                            End If
                        Next

                        SalesDataCollection.Add(SalesHash)
                        SalesHash = Nothing
                    Next
                Else
                    SalesHash = New Hashtable

                    'print stream generated by CE application service do not have ticket line at the master line
                    'therefore we need to make a 0 base index if the first char is ~
                    If Microsoft.VisualBasic.Left(st, 1) = "~" Then
                        st = Mid(st, 2)
                    End If

                    LoadSalesHash(st.Split("~"), SalesHash)

                    For Each Key In ExtraPrintDetails.Keys
                        If Not SalesHash.ContainsKey(Key) Then
                            Value = Utility.Nz(ExtraPrintDetails.item(Key), String.Empty)
                            SalesHash.Add(Key, Value)
                        End If
                    Next

                    SalesDataCollection.Add(SalesHash)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Values for a repeated key are appended, never overwritten, so callers must expect
    ''' "|visDelim|" inside values.
    ''' </summary>
    Private Sub LoadSalesHash(ByVal SalesData() As String, ByRef SalesHash As Hashtable)
        '*******************************************************************************
        'Purpose:   Load the sales details such as Confirmation number into a Hashtable
        'Inputs:    String Array containing Sales details
        'Outputs:   Ref param to Hashtable containing Sales details in the form of Key=Value pair
        'Returns:   None
        '*******************************************************************************

        Dim SalesDetails() As String
        Dim Key As String = Nothing
        Dim Value As String

        If Not SalesData Is Nothing Then
            For intLoop As Integer = 0 To SalesData.Length - 1
                ' Only the first "=" separates key and value. For example, "Note=a=b" stores
                ' "a=b".
                SalesDetails = SalesData(intLoop).Split(New Char() {"="c}, 2)
                If SalesDetails.Length > 0 Then
                    Key = Utility.Nz(SalesDetails(0), String.Empty)

                    If SalesDetails.Length > 1 Then
                        Value = Utility.Nz(SalesDetails(1), String.Empty)
                    Else
                        Value = String.Empty
                    End If

                    ' Keys are case-sensitive here, so "Seat" and "seat" are stored apart.
                    ' "Seat=A1" followed by "Seat=A2" gives "A1|visDelim|A2".
                    If SalesHash.ContainsKey(Key) Then
                        SalesHash(Key) = SalesHash(Key) & "|visDelim|" & Value
                    Else
                        ' Fields with an empty key are dropped.
                        If Not String.IsNullOrEmpty(Key) Then
                            SalesHash.Add(Key, Value)
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Value is in/out. It keeps the caller's default when no key matches, so template values
    ''' act as fallbacks.
    ''' </summary>
    Private Sub GetHashDataValue(ByVal HashData As Hashtable, ByVal Id As String, ByRef Value As String)
        If Not HashData Is Nothing Then
            For Each Key As String In HashData.Keys
                ' Matching ignores case, unlike the Hashtable itself. If several keys differ
                ' only by case, the first non-empty one in enumeration order is taken.
                If UCase(Key) = UCase(Id) Then
                    Value = HashData(Key).ToString()

                    ' A matching key with an empty value still overwrites the default with an
                    ' empty string. The search then goes on for a non-empty match.
                    If Not String.IsNullOrEmpty(Value) Then Exit For
                End If
            Next
        End If

        ' Callers always get a string back, never Nothing.
        If Value Is Nothing Then Value = String.Empty
    End Sub

    ''' <summary>
    ''' The returned string is the base directory for image paths; the parsed template comes
    ''' back through objXmlDocument. Nothing means no template file was found.
    ''' </summary>
    Private Function LoadXmlTemplate(ByVal templateDirectory As String, ByVal userLanguageContext As Web.Language.UserLanguageContext, ByVal printStream As PrintStream, ByRef objXmlDocument As Xml.XmlDocument) As String
        '*******************************************************************************
        'Purpose:   Loads the XML print template for the specified cinema and language.
        'Inputs:    Specifies the cinema and language.
        'Returns:   The XML Document on success.
        '           Nothing on failure to load the template (this does not include XML
        '           parse errors due to invalid XML templates).
        '*******************************************************************************

        Dim printOutType = printStream.PrintDocumentType
        ' The match is exact and case-sensitive. Any other type, including none, uses the
        ' ticket template.
        Select Case (printOutType)
            Case "Voucher"
                Return LoadConcessionXMLTemplate(templateDirectory, printStream.VoucherTypeProductCode, "eVoucher", objXmlDocument)
            Case "GiftCard"
                Return LoadConcessionXMLTemplate(templateDirectory, printStream.VoucherTypeProductCode, "eGiftCard", objXmlDocument)
            Case Else
                Return LoadTicketXmlTemplate(templateDirectory, userLanguageContext, printStream.CinemaId, objXmlDocument)
        End Select
    End Function

    Private Shared Function LoadTicketXmlTemplate(ByVal templateDirectory As String, userLanguageContext As Web.Language.UserLanguageContext, cinemaId As String, ByRef xmlDoc As Xml.XmlDocument) As String
        Dim _templateDirectory As String
        Dim cinemaLanguage, culture, cultureXML, defaultCultureXML As String

        ' templateDirectory must end with a separator, because names are joined without one.
        ' For example, "C:\site\" with cinema "12" and culture "fr-FR" tries
        ' "C:\site\Templates/PrintAtHome12_fr-FR.xml", then "...PrintAtHome_fr-FR.xml", then
        ' "...PrintAtHome.xml".
        Dim templatesDirectory = String.Format("{0}Templates/PrintAtHome", templateDirectory)
        defaultCultureXML = Nothing

        If xmlDoc Is Nothing Then xmlDoc = New Xml.XmlDocument()
        ' Without a resolver, Load cannot fetch external DTDs or entities named in a template.
        xmlDoc.XmlResolver = Nothing

        Try
            culture = userLanguageContext.UserLanguageTag

            If Not String.IsNullOrEmpty(culture) Then
                cinemaLanguage = String.Format("{0}{1}_{2}.xml", templatesDirectory, cinemaId, culture)
                cultureXML = String.Format("{0}_{1}.xml", templatesDirectory, culture)
                defaultCultureXML = String.Format("{0}.xml", templatesDirectory)
            ElseIf userLanguageContext.IsAlternateLanguage Then
                ' Alternate-language lookup has no third fallback; the plain default template
                ' is tried only when a culture tag is set.
                cinemaLanguage = String.Format("{0}Alt{1}.xml", templatesDirectory, cinemaId)
                cultureXML = String.Format("{0}Alt.xml", templatesDirectory)
            Else
                cinemaLanguage = String.Format("{0}{1}.xml", templatesDirectory, cinemaId)
                cultureXML = String.Format("{0}.xml", templatesDirectory)
            End If

            ' The most specific file is tried first. The first one that exists is used even if
            ' a later one would also match.
            If File.Exists(cinemaLanguage) Then
                xmlDoc.Load(cinemaLanguage)
                ' Ticket templates resolve image paths against the root directory, not the
                ' Templates folder.
                _templateDirectory = templateDirectory
            ElseIf File.Exists(cultureXML) Then
                xmlDoc.Load(cultureXML)
                _templateDirectory = templateDirectory
            ElseIf Not String.IsNullOrEmpty(defaultCultureXML) AndAlso File.Exists(defaultCultureXML) Then
                xmlDoc.Load(defaultCultureXML)
                _templateDirectory = templateDirectory
            Else
                Return Nothing
            End If
        Catch CommandException As Exception
            ' A missing language context or an unparsable template is passed up to the
            ' caller, which logs it.
            Throw
        End Try

        Return _templateDirectory
    End Function

    ''' <summary>
    ''' There is no Try here, so a malformed template throws up to CreatePdf, which then returns
    ''' Nothing.
    ''' </summary>
    Private Function LoadConcessionXMLTemplate(ByVal templateDirectory As String, voucherTypeProductCode As String, concessionName As String, ByRef XmlDoc As Xml.XmlDocument) As String
        Dim concessionXmlPath As String

        If XmlDoc Is Nothing Then XmlDoc = New Xml.XmlDocument()
        XmlDoc.XmlResolver = Nothing
        templateDirectory = String.Format("{0}Templates/GiftStore/", templateDirectory)
        ' For example, product code "GC50" tries "Templates/GiftStore/GC50/eGiftCard.xml"
        ' first, then "Templates/GiftStore/eGiftCard.xml".
        concessionXmlPath = String.Format("{0}{1}/{2}.xml", templateDirectory, voucherTypeProductCode, concessionName)
        Dim templatepathWithoutVoucherTypeProductCodeFolder = String.Format("{0}{1}.xml", templateDirectory, concessionName)

        If File.Exists(concessionXmlPath) Then
            XmlDoc.Load(concessionXmlPath)
            ' The folder returned is the one the template was found in, so images resolve next
            ' to it.
            Return Path.Combine(templateDirectory, voucherTypeProductCode)
        ElseIf File.Exists(templatepathWithoutVoucherTypeProductCodeFolder) Then
            XmlDoc.Load(templatepathWithoutVoucherTypeProductCodeFolder)
            Return templateDirectory
        End If

        Return Nothing
    End Function

    Private Function GetPdfPageSize(ByVal PageSize As String) As ceTe.DynamicPDF.PageSize
        '*******************************************************************************
        'Purpose:   Convert the page size used within the xml PDF templates to correct PDF
        '           page size.
        'Inputs:    Page size name.
        'Returns:   The page size as per the correct ceTe PDF standard.
        '*******************************************************************************
        Select Case UCase(PageSize)
            Case "LETTER"
                Return ceTe.DynamicPDF.PageSize.Letter
            Case Else
                Return ceTe.DynamicPDF.PageSize.A4
        End Select
    End Function

    Private Function GetPdfPageOrientation(ByVal PageSize As String) As ceTe.DynamicPDF.PageOrientation
        '*******************************************************************************
        'Purpose:   Convert the page orientation used within the xml PDF templates to
        '           correct PDF page orientation.
        'Inputs:    Page orientation name.
        'Returns:   The page orientation as per the correct ceTe PDF standard.
        '*******************************************************************************
        Select Case UCase(PageSize)
            Case "LANDSCAPE"
                Return ceTe.DynamicPDF.PageOrientation.Landscape
            Case Else
                Return ceTe.DynamicPDF.PageOrientation.Portrait
        End Select
    End Function

    Private Function GetPdfAlign(ByVal Align As String) As ceTe.DynamicPDF.TextAlign
        '*******************************************************************************
        'Purpose:   Convert text areas text alignment from xml PDF templates to correct
        '           PDF alignment standard.
        'Inputs:    Text Area alignment value
        'Returns:   The alignment value as per the correct ceTe PDF standard.
        '*******************************************************************************
        Select Case UCase(Align)
            Case "CENTRE", "CENTER"
                Return ceTe.DynamicPDF.TextAlign.Center
            Case "RIGHT"
                Return ceTe.DynamicPDF.TextAlign.Right
            Case Else
                Return ceTe.DynamicPDF.TextAlign.Left
        End Select
    End Function

    Private Function GetPdfVAlign(ByVal Align As String) As ceTe.DynamicPDF.VAlign
        '*******************************************************************************
        'Purpose:   Convert text areas text alignment from xml PDF templates to correct
        '           PDF alignment standard.
        'Inputs:    Text Area alignment value
        'Returns:   The alignment value as per the correct ceTe PDF standard.
        '*******************************************************************************
        Select Case UCase(Align)
            ' The default is Bottom, not Top, when valign is unrecognised.
            Case "CENTRE", "CENTER"
                Return ceTe.DynamicPDF.VAlign.Center
            Case "TOP"
                Return ceTe.DynamicPDF.VAlign.Top
            Case Else
                Return ceTe.DynamicPDF.VAlign.Bottom
        End Select
    End Function

    Private Function GetBooleanValue(ByVal Attribute As Xml.XmlAttribute) As Boolean
        '*******************************************************************************
        'Purpose:   Convert boolean attribute from xml PDF templates to mathing boolean
        '           value.
        'Inputs:    Xml Attribute
        'Returns:   The boolean value.
        '*******************************************************************************
        If Not Attribute Is Nothing Then
            ' Only "Y" counts as true. "YES" or "TRUE" read as False, and so does a missing
            ' attribute.
            Select Case UCase(Utility.Nz(Attribute.Value, String.Empty).ToString())
                Case "Y"
                    Return True
                Case Else
                    Return False
            End Select
        End If
    End Function

    Private Function GetSingleValue(ByVal Attribute As Xml.XmlAttribute) As Single
        '*******************************************************************************
        'Purpose:   Returns the  value of the attribute if the attribute's value can be conveted to single
        '           if no value is found or convertable the function returnes 0.
        'Inputs:    Xml Attributes
        'Returns:   The single value.
        '*******************************************************************************

        Dim anyValue As Object
        Dim singleValue As Single = 0

        If Not Attribute Is Nothing Then
            anyValue = Utility.Nz(Attribute.Value, 0)
            ' IsNumeric and CSng parse with the current culture, so the decimal separator
            ' depends on the thread's culture. Non-numeric text gives 0.
            If IsNumeric(anyValue) Then singleValue = CSng(anyValue)
        End If

        Return singleValue
    End Function

    Private Function GetStringValue(ByVal Attribute As Xml.XmlAttribute) As String
        '*******************************************************************************
        'Purpose:   Returns the  value of the attribute if found, if no value is found the function returnes an empty string
        'Inputs:    Xml Attributes
        'Returns:   The string value.
        '*******************************************************************************

        Dim result As String = String.Empty

        If Not Attribute Is Nothing Then
            result = Utility.Nz(Attribute.Value, String.Empty).ToString()
        End If

        Return result
    End Function

    Private Sub BuildPdfImages(ByVal TemplateDirectory As String, ByVal ImageNodeList As Xml.XmlNodeList, ByVal SalesData As Hashtable, ByRef PdfPage As Page)
        Dim Image As PageElements.Image
        Dim ImageAngle, ImageX, ImageY As Single
        Dim ImagePath, ImageProperty, FileName As String
        Dim ImageNode As Xml.XmlNode

        If Not ImageNodeList Is Nothing Then
            For intLoop = 0 To ImageNodeList.Count - 1
                ' A record value under the image's id replaces whatever path is worked out
                ' below, including a film image.
                ImageNode = ImageNodeList.Item(intLoop)
                'Load image path from XML if the id not found in Sales hash Table
                ImageProperty = GetStringValue(ImageNode.Attributes("id"))

                'The Filename attribute will pick a film specific picture
                'if the film specific picture is not available the default picture is loaded
                If Not ImageNode.Attributes("filename") Is Nothing Then
                    ' The filename attribute names a sales record key, not a file. This lookup
                    ' is case-sensitive, and the key must be present in the record.
                    FileName = SalesData(GetStringValue(ImageNode.Attributes("filename")))

                    If FileName.Contains("|visDelim|") = True Then
                        ' Only the first of several repeated values is used. For example,
                        ' "F1|visDelim|F2" gives "F1".
                        FileName = FileName.Split("|")(0)
                    End If

                    ImagePath = GetFilmImagePath(FileName, GetStringValue(ImageNode.Attributes("path")), TemplateDirectory)
                Else
                    ' The path is taken relative to the template directory. Path.Combine drops
                    ' the directory if the path is rooted.
                    ImagePath = GetStringValue(ImageNode.Attributes("path"))
                End If

                'Load image path & file name from sales hash
                GetHashDataValue(SalesData, ImageProperty, ImagePath)

                'Make a fully qualified path from virtual path
                'of the current directory
                ImagePath = Path.Combine(TemplateDirectory, ImagePath)

                ImageX = GetSingleValue(ImageNode.Attributes("x"))
                ImageY = GetSingleValue(ImageNode.Attributes("y"))
                ImageAngle = GetSingleValue(ImageNode.Attributes("angle"))

                ' Images are placed at scale 1. The width and height attributes override the
                ' size only when present.
                Image = New PageElements.Image(ImagePath, ImageX, ImageY, 1)
                Image.Angle = ImageAngle

                If Not ImageNode.Attributes("width") Is Nothing Then
                    Image.Width = GetSingleValue(ImageNode.Attributes("width"))
                End If

                If Not ImageNode.Attributes("height") Is Nothing Then
                    Image.Height = GetSingleValue(ImageNode.Attributes("height"))
                End If

                PdfPage.Elements.Add(Image)
            Next
        End If
    End Sub

    Private Function GetFilmImagePath(fileName As String, imagePath As String, templateDirectory As String) As String
        Dim file As String
        Dim imagePathDirectory = Path.Combine(templateDirectory, imagePath)
        ' Any extension matches, and the first file returned is used. When no film image
        ' matches, a Default.* file must exist in the folder, otherwise indexing the empty
        ' list throws.
        Dim filmImageFileList = System.IO.Directory.GetFiles(imagePathDirectory, String.Format("{0}.*", fileName))

        If filmImageFileList.Length() = 0 Then
            Dim defaultImageFileList As String() = System.IO.Directory.GetFiles(imagePathDirectory, "Default.*")
            file = System.IO.Path.GetFileName(defaultImageFileList(0))
        Else
            file = System.IO.Path.GetFileName(filmImageFileList(0))
        End If

        ' The result stays relative to the template directory because BuildPdfImages combines
        ' it with that directory again.
        Return Path.Combine(imagePath, file)
    End Function

    Private Sub BuildPdfBarcodes(ByVal BarcodeNodeList As Xml.XmlNodeList, ByVal SalesData As Hashtable, ByRef PdfPage As Page)
        Dim Barcode As ceTe.DynamicPDF.PageElements.BarCoding.BarCode
        Dim BarcodeAngle, BarcodeX, BarcodeY, BarcodeHeight, BarcodeRatio As Single
        Dim BarcodeId, BarcodeValue, BarcodeType As String
        Dim BarcodeElement As PageElement
        Dim BarcodeNode As Xml.XmlNode

        If Not BarcodeNodeList Is Nothing Then
            For intLoop = 0 To BarcodeNodeList.Count - 1

                BarcodeNode = BarcodeNodeList.Item(intLoop)

                BarcodeId = GetStringValue(BarcodeNode.Attributes("id"))
                ' This is only a fallback; a record value under the barcode's id replaces it.
                BarcodeValue = GetStringValue(BarcodeNode.Attributes("value"))

                BarcodeX = GetSingleValue(BarcodeNode.Attributes("x"))
                BarcodeY = GetSingleValue(BarcodeNode.Attributes("y"))
                BarcodeHeight = GetSingleValue(BarcodeNode.Attributes("height"))
                BarcodeRatio = GetSingleValue(BarcodeNode.Attributes("widthRatio"))
                BarcodeAngle = GetSingleValue(BarcodeNode.Attributes("angle"))
                BarcodeType = GetStringValue(BarcodeNode.Attributes("type"))

                'BarcodeValue will become the value found in XML if no value is found in hash table
                GetHashDataValue(SalesData, BarcodeId, BarcodeValue)

                ' "QR", in any case, gives a QR code sized by height; its angle and widthRatio
                ' are ignored. Any other type, including none, gives Code 39.
                Select Case BarcodeType.ToUpper()
                    Case "QR"
                        BarcodeElement = New PageElements.BarCoding.QrCode(BarcodeValue, BarcodeX, BarcodeY, BarcodeHeight)
                    Case Else
                        '39 is the default bar code
                        Barcode = New PageElements.BarCoding.Code39(BarcodeValue, BarcodeX, BarcodeY, BarcodeHeight, BarcodeRatio)
                        Barcode.Angle = BarcodeAngle
                        BarcodeElement = Barcode
                End Select

                PdfPage.Elements.Add(BarcodeElement)
            Next
        End If
    End Sub

    Private Sub BuildPdfTextAreas(ByVal TextAreaNodeList As Xml.XmlNodeList, ByVal SalesData As Hashtable, ByVal UseBorders As Boolean, ByRef PdfPage As Page)
        Dim Value As String
        Dim TextArea As PageElements.TextArea
        Dim FontSize, TextX, TextY, TextAreaHeight, TextAreaWidth, Angle As Single
        Dim Id, Delimeter, FontName, TextAreaProperty, Language As String
        Dim Align As ceTe.DynamicPDF.TextAlign
        Dim VAlign As ceTe.DynamicPDF.VAlign
        Dim TextAreaNode As Xml.XmlNode
        Dim TextFont As Font
        Dim IsUnicodeText As Boolean
        Dim FontColor As Color
        Dim FontColorString As String

        If Not TextAreaNodeList Is Nothing Then
            For intLoop = 0 To TextAreaNodeList.Count - 1
                TextAreaNode = TextAreaNodeList.Item(intLoop)

                TextAreaProperty = GetStringValue(TextAreaNode.Attributes("id"))
                FontName = GetStringValue(TextAreaNode.Attributes("truetypefont"))
                FontSize = GetSingleValue(TextAreaNode.Attributes("fontsize"))
                TextX = GetSingleValue(TextAreaNode.Attributes("x"))
                TextY = GetSingleValue(TextAreaNode.Attributes("y"))
                TextAreaHeight = GetSingleValue(TextAreaNode.Attributes("height"))
                TextAreaWidth = GetSingleValue(TextAreaNode.Attributes("width"))
                Value = GetStringValue(TextAreaNode.Attributes("value"))
                Language = GetStringValue(TextAreaNode.Attributes("language"))

                Angle = GetSingleValue(TextAreaNode.Attributes("angle"))
                ' The align and valign attributes are required on every text area; a missing
                ' one throws.
                Align = GetPdfAlign(TextAreaNode.Attributes("align").Value)
                VAlign = GetPdfVAlign(TextAreaNode.Attributes("valign").Value)
                IsUnicodeText = False
                ' The listed languages use built-in CJK fonts. All other text loads the
                ' truetypefont file instead.
                Select Case UCase(Language)
                    Case "SIMPLIFIED CHINESE"
                        TextFont = Font.SinoTypeSongLight
                        IsUnicodeText = True
                    Case "TRADITIONAL CHINESE"
                        TextFont = Font.MonotypeHeiMedium
                        IsUnicodeText = True
                    Case "JAPANESE"
                        TextFont = Font.HeiseiKakuGothicW5
                        IsUnicodeText = True
                    Case "KOREAN"
                        TextFont = Font.HanyangSystemsGothicMedium
                        IsUnicodeText = True
                End Select

                'Value will become the value found in XML if no value is found in hash table
                GetHashDataValue(SalesData, TextAreaProperty, Value)

                ' The attribute is spelled "delimeter" in templates. If it is missing,
                ' repeated values run together with nothing between them.
                Delimeter = GetStringValue(TextAreaNode.Attributes("delimeter"))

                If Value.IndexOf("|visDelim|") >= 0 Then
                    Value = Replace(Value, "|visDelim|", Delimeter)
                End If

                ' This runs after the delimiter replacement. A delimeter of "\n" therefore
                ' puts each repeated value on its own line.
                Value = Value.Replace("\n", vbCrLf)
                Value = Value.Replace("\N", vbCrLf)
                FontColorString = GetStringValue(TextAreaNode.Attributes("color"))
                If String.IsNullOrEmpty(FontColorString) Then
                    FontColor = Grayscale.Black
                Else
                    ' An empty color attribute gives black.
                    FontColor = New WebColor(FontColorString) ' If no color is chosen the color will be black instead of red
                End If

                If IsUnicodeText Then
                    TextArea = New PageElements.TextArea(Value, TextX, TextY, TextAreaWidth, TextAreaHeight, TextFont, FontSize, FontColor)
                Else
                    ' For example, truetypefont="Arial" loads "Arial.ttf", so the attribute
                    ' must name an existing font file without its extension.
                    Dim ttfontName As String = FontName & ".ttf"
                    Dim trueTypeFont = New OpenTypeFont(ttfontName)
                    TextArea = New PageElements.TextArea(Value, TextX, TextY, TextAreaWidth, TextAreaHeight, trueTypeFont, FontSize, FontColor)
                End If

                TextArea.VAlign = VAlign
                TextArea.Align = Align
                TextArea.Angle = Angle

                PdfPage.Elements.Add(TextArea)

                If UseBorders Then
                    ' The border uses the text colour and the text area's own bounds.
                    PdfPage.Elements.Add(New PageElements.Rectangle(TextX, TextY, TextAreaWidth, TextAreaHeight, FontColor))
                End If
            Next
        End If
    End Sub
End Class

''' <summary>
''' Data carries the raw key=value stream. IsTicketStream picks the "|" or "^" record split, and
''' PrintDocumentType picks the template family.
''' </summary>
Public Class PrintStream
    Public Property Data As String
    Public Property IsTicketStream As Boolean
    Public Property CinemaId As String
    Public Property BookingNumber As String
    Public Property CustomerEmail As String
    Public Property CustomerName As String
    Public Property CustomerAddress1 As String
    Public Property CustomerAddress2 As String
    Public Property CustomerZipCode As String
    Public Property VoucherTypeProductCode() As String
    Public Property PrintDocumentType As String
End Class
