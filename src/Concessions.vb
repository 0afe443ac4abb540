' Holds the concession items of an order as a typed list and writes them into the order's XML.
' Items enter through the Add overloads, which all end in one Friend Add. That Add reads the
' item's catalogue row through GetConcessionItemData, merges it with the caller's price,
' promotion, discount and loyalty values, and appends the new Concession. Catalogue rows that were
' read without error are kept in a growing array for the life of the collection, so a repeated
' item reaches the database once. BuildConcessionsXMLString writes one conc element per item with
' a positive quantity and numbers delivery IDs with a running counter. BuildDeliveryInfoXml then
' walks the list again and must advance its own counter in the same way, so that each delivery
' element matches a deliveryid already written.
Imports Calrevel.Common.Extensions
Imports Calrevel.SalesServer.Client.ConcessionOrdering

''' <summary>
''' Items are stored as Concession objects in the inherited List, and every typed accessor below
''' casts on read, so only Concession instances may be put in it.
''' </summary>
Public NotInheritable Class Concessions
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' Result of SetDeliveryCode; its Outcome argument carries the matching text.
    ''' </summary>
    Public Enum SetDeliveryCodeResult
        OK = 0
        ITEM_NOT_FOUND = 1
        ITEM_NOT_SHIPPED = 2
    End Enum

    Private Structure structConcessionItem ' Temporary construction container, used for fast DB access.
        ''' <summary>
        ''' Left as Nothing when the catalogue read fails; Add tests this field to tell a real row
        ''' from an empty result.
        ''' </summary>
        Dim ItemID As String
        Dim Description As String
        Dim AltDescription As String
        Dim SequenceNumber As Integer
        Dim PriceInCents As Integer
        Dim ShippingCode As String
        Dim VoucherBarcode As String
        Dim PickupRequired As Boolean
        Dim ItemHOPK As String
    End Structure

#Region " Module Implimentation And General Use Methods"

    ''' <summary>
    ''' Used both by the catalogue query and by the check at the start of Add, which rejects an
    ''' empty value.
    ''' </summary>
    Private msCinemaId As String = ""
    ''' <summary>
    ''' Passed to the catalogue query together with the cinema and item IDs.
    ''' </summary>
    Private msClientId As String = ""
    Private msTransIdTemp As String = ""
    Private mnOfflineTransNo As Integer = 0
    Private msUserId As String = ""
    ''' <summary>
    ''' Application name handed to DataServices and to every error log call.
    ''' </summary>
    Private msConfigUtilAppName As String = ""
    ''' <summary>
    ''' Order that owns this collection; the XML builders read its sessions and last promotion code,
    ''' and it stays Nothing when the one-argument constructor is used.
    ''' </summary>
    Private moParent As Order
    Private msConnectionString As String = ""
    Private Const CLASSNAME As String = "Concessions."

    Private mbIsPackageCollection As Boolean = False

    ''' <summary>
    ''' Cache of catalogue rows read so far, searched linearly by item ID and grown by one slot on
    ''' each miss in GetConcessionItemData.
    ''' </summary>
    Private mstructConcessionItems() As structConcessionItem

    Public ReadOnly Property CinemaId() As String
        Get
            CinemaId = msCinemaId
        End Get
    End Property
    Friend Property ClientId() As String
        Get
            ClientId = msClientId
        End Get
        Set(ByVal Value As String)
            msClientId = Value
        End Set
    End Property
    Friend Property TransIdTemp() As String
        Get
            TransIdTemp = msTransIdTemp
        End Get
        Set(ByVal Value As String)
            msTransIdTemp = Value
        End Set
    End Property
    Friend Property OfflineTransNo() As Integer
        Get
            OfflineTransNo = mnOfflineTransNo
        End Get
        Set(ByVal Value As Integer)
            mnOfflineTransNo = Value
        End Set
    End Property
    Friend Property IsChildCollection() As Boolean
        Get
            IsChildCollection = mbIsPackageCollection
        End Get
        Set(ByVal Value As Boolean)
            mbIsPackageCollection = Value
        End Set
    End Property

    ''' <summary>
    ''' Appends an already built Concession without any catalogue lookup and returns the instance
    ''' now stored in the list.
    ''' </summary>
    Friend Function Add(ByVal oConcession As Concession) As Concession
        Dim nNewIndex As Integer

        nNewIndex = List.Add(oConcession)
        Add = CType(List(nNewIndex), Concession)

    End Function
    ''' <summary>
    ''' Linear search that returns the first item whose inventory ID matches, or Nothing when none
    ''' does.
    ''' </summary>
    Public Function ItemById(ByVal OrderI_intInventoryId As Integer) As Concession
        Dim nCount As Integer

        For nCount = 0 To List.Count - 1
            If CType(List(nCount), Concession).OrderI_intInventoryId = OrderI_intInventoryId Then
                Return CType(List.Item(nCount), Concession)
            End If
        Next nCount

        Return Nothing

    End Function
    Public Function ItemByItemId(ByVal Item_strItemId As Integer) As Concession
        Dim nCount As Integer

        For nCount = 0 To List.Count - 1
            If CType(List(nCount), Concession).Item_strItemId = Item_strItemId Then
                Return CType(List.Item(nCount), Concession)
            End If
        Next nCount

        Return Nothing

    End Function

    ''' <summary>
    ''' An index at or past Count yields Nothing instead of an exception.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Concession
        Get
            Dim Current As Concession = Nothing

            If Index <= List.Count - 1 Then
                Current = CType(List(Index), Concession)
            End If
            Item = Current
        End Get
    End Property

    ''' <summary>
    ''' Sets only the cinema; the parent order, application name and connection string stay empty,
    ''' and the XML builders read the parent order.
    ''' </summary>
    Friend Sub New(ByVal CinemaId As String)
        MyBase.New()

        msCinemaId = CinemaId
    End Sub


    ''' <summary>
    ''' Full constructor, for collections whose items are looked up in the database and written to
    ''' order XML.
    ''' </summary>
    Friend Sub New(ByVal UserId As String, ByVal CinemaId As String, ByVal AppId As String, ByVal Parent As Order, ByVal ConnectionString As String)
        MyBase.New()

        moParent = Parent
        msCinemaId = CinemaId
        msUserId = UserId
        msConfigUtilAppName = AppId
        msConnectionString = ConnectionString
    End Sub

#End Region


#Region "Add"

    ''' <summary>
    ''' Simplest public form: no session, delivery code, promotion or caller price, so the price
    ''' comes from the catalogue and SessionID becomes "0", which the XML builder later replaces
    ''' with the order's first session.
    ''' </summary>
    Public Function Add(ByVal ItemID As String, ByVal Qty As Integer) As Boolean
        Return Me.Add(ItemID, Qty, 0, "", False)
    End Function
    Public Function Add(ByVal ItemID As String, ByVal Qty As Integer, ByVal SessionID As Integer, ByVal DeliveryCode As String, ByVal BackOrder As Boolean) As Boolean
        Return Me.Add(ItemID, Qty, SessionID, DeliveryCode, BackOrder, "", "", 0)
    End Function
    ''' <summary>
    ''' Reuses PriceInCents as the discount price, so for a promotion item the XML discountvalue is
    ''' zero; for example a price of 400 gives discountprice 400 and discountvalue 400 - 400 = 0.
    ''' The Concession returned by the Friend Add is reduced to True or False.
    ''' </summary>
    Public Function Add(ByVal ItemID As String, ByVal Qty As Integer, ByVal SessionID As Integer, ByVal DeliveryCode As String, ByVal BackOrder As Boolean, ByVal PromoCode As String, ByVal PromoReportCode As String, ByVal PriceInCents As Integer) As Boolean
        If Me.Add(ItemID, Qty, SessionID, DeliveryCode, BackOrder, PromoCode, PromoReportCode, PriceInCents, 0, "", "", 0, "", PriceInCents, False, 0, "", Decimal.Zero, "", False, 0, Nothing, Nothing, False, Nothing) Is Nothing Then Return False Else Return True
    End Function
    ''' <summary>
    ''' Adds discount and loyalty values; inventory ID, status, parent type, package group and tax
    ''' code are fixed at 0 or empty, so a package group never forces the item to non-shipping.
    ''' </summary>
    Public Function Add(ByVal ItemID As String, ByVal Qty As Integer, ByVal SessionID As Integer, ByVal DeliveryCode As String, ByVal BackOrder As Boolean, ByVal PromoCode As String, ByVal PromoReportCode As String, ByVal PriceInCents As Integer, ByVal DiscountPrice As Int64, ByVal ApplyDiscount As Boolean, ByVal DiscountQty As Integer, ByVal DiscountReportCode As String, ByVal DiscountLtyPointsCost As Decimal, ByVal RecognitionID As String) As Boolean
        If Me.Add(ItemID, Qty, SessionID, DeliveryCode, BackOrder, PromoCode, PromoReportCode, PriceInCents, 0, "", "", 0, "", DiscountPrice, ApplyDiscount, DiscountQty, DiscountReportCode, DiscountLtyPointsCost, RecognitionID, False, 0, "", Nothing, False, Nothing) Is Nothing Then Return False Else Return True
    End Function
    Public Function Add(ByVal ItemID As String, ByVal Qty As Integer, ByVal SessionID As Integer, ByVal DeliveryCode As String, ByVal BackOrder As Boolean, ByVal PromoCode As String, ByVal PromoReportCode As String, ByVal PriceInCents As Integer, ByVal DiscountPrice As Int64, ByVal ApplyDiscount As Boolean, ByVal DiscountQty As Integer, ByVal DiscountReportCode As String, ByVal DiscountLtyPointsCost As Decimal, ByVal RecognitionID As String, ByVal LoyaltyRecognitionSequence As Integer) As Boolean
        If Me.Add(ItemID, Qty, SessionID, DeliveryCode, BackOrder, PromoCode, PromoReportCode, PriceInCents, 0, "", "", 0, "", DiscountPrice, ApplyDiscount, DiscountQty, DiscountReportCode, DiscountLtyPointsCost, RecognitionID, False, LoyaltyRecognitionSequence, "", Nothing, False, Nothing) Is Nothing Then Return False Else Return True
    End Function

    ''' <summary>
    ''' The package fields are set on the returned Concession after the main Add, so a failed Add
    ''' leaves nothing to set and returns False.
    ''' </summary>
    Public Function Add(ByVal ItemID As String, ByVal Qty As Integer, ByVal SessionID As Integer, ByVal DeliveryCode As String, ByVal BackOrder As Boolean, ByVal PromoCode As String, ByVal PromoReportCode As String, ByVal PriceInCents As Integer, ByVal DiscountPrice As Int64, ByVal ApplyDiscount As Boolean, ByVal DiscountQty As Integer, ByVal DiscountReportCode As String, ByVal DiscountLtyPointsCost As Decimal, ByVal RecognitionID As String, ByVal LoyaltyRecognitionSequence As Integer, ByVal HeadOfficeItemCode As String, Optional ByVal parentItemId As String = Nothing, Optional ByVal packageChildItems As List(Of ConcessionPackageChildItem) = Nothing) As Boolean
        Dim concession = Me.Add(ItemID, Qty, SessionID, DeliveryCode, BackOrder, PromoCode, PromoReportCode, PriceInCents, 0, "", "", 0, "", DiscountPrice, ApplyDiscount, DiscountQty, DiscountReportCode, DiscountLtyPointsCost, RecognitionID, False, LoyaltyRecognitionSequence, HeadOfficeItemCode, Nothing, False, Nothing)

        If concession Is Nothing Then Return False

        concession.ParentItemId = parentItemId
        concession.PackageChildItems = packageChildItems

        Return True
    End Function

    ''' <summary>
    ''' The only public overload that forwards purchase type, the VGC barcode flag and per-item
    ''' delivery information; parent and package child items are copied afterwards, as in the
    ''' overload above.
    ''' </summary>
    Public Function Add(ByVal concession As ConcessionData) As Boolean
        Dim newConcession = Me.Add(concession.ItemId,
                                   concession.Qty,
                                   concession.SessionId,
                                   concession.DeliveryCode,
                                   concession.BackOrder,
                                   concession.PromoCode,
                                   concession.PromoReportCode,
                                   concession.PriceInCents,
                                   0, "", "", 0, "",
                                   concession.DiscountPrice,
                                   concession.ApplyDiscount,
                                   concession.DiscountQty,
                                   concession.DiscountReportCode,
                                   concession.DiscountLtyPointsCost,
                                   concession.RecognitionId,
                                   concession.IsLoyaltyMembershipActivation,
                                   concession.LoyaltyRecognitionSequence,
                                   concession.HeadOfficeItemCode,
                                   concession.PurchaseType,
                                   concession.GetBarcodeFromVGC,
                                   concession.ItemDeliveryInfo)

        If newConcession Is Nothing Then Return False

        newConcession.ParentItemId = concession.ParentItemId
        newConcession.PackageChildItems = concession.PackageChildItems

        Return True
    End Function

    ''' <summary>
    ''' Every public Add ends here. Any exception, including the two raised below, is logged and
    ''' turned into a Nothing result, so callers only see success or failure.
    ''' </summary>
    Friend Function Add(ByVal ItemID As String, ByVal Qty As Integer, ByVal SessionID As String, ByVal DeliveryCode As String, ByVal BackOrder As Boolean, ByVal PromoCode As String, ByVal PromoReportCode As String, ByVal PriceInCents As Integer, ByVal InventoryID As Integer, ByVal Status As String, ByVal ParentTTypeCode As String, ByVal PackageGroupNo As Integer, ByVal TaxCode As String, ByVal DiscountPrice As Int64, ByVal ApplyDiscount As Boolean, ByVal DiscountQty As Integer, ByVal DiscountReportCode As String, ByVal DiscountLtyPointsCost As Decimal, ByVal RecognitionID As String, ByVal IsLoyaltyMembershipActivation As Boolean, ByVal LoyaltyRecognitionSequence As Integer, ByVal HeadOfficeItemCode As String, Optional ByVal PurchaseType As String = Nothing, Optional ByVal GetBarcodeFromVGC As Boolean = False, Optional ByVal ItemDeliveryInfo As ItemDeliveryInfo = Nothing) As Concession
        Dim oConcessions As Concession
        Dim DBConcession As structConcessionItem

        Try

            ' Both IDs are required because GetConcessionItemData queries by cinema and item.
            If msCinemaId = "" Or ItemID = "" Then
                Throw New System.Exception("CALREVEL: Concessions must be initialised with a Cinema ID and Item ID")
            End If

            'get the concession data, either from the db or an internal structure
            DBConcession = Me.GetConcessionItemData(ItemID)

            ' A missing catalogue row is fatal only when the caller supplied nothing to price the
            ' item with: a non-zero price, a promotion code or a recognition ID each let it
            ' through.
            If DBConcession.ItemID Is Nothing AndAlso PriceInCents = 0 AndAlso String.IsNullOrEmpty(PromoCode) AndAlso String.IsNullOrEmpty(RecognitionID) Then
                Throw New System.Exception("CALREVEL: Concession item data could not be read for Item ID " & ItemID)
            End If

            oConcessions = New Concession

            With oConcessions
                .Item_strItemIdI = ItemID
                .OrderI_intQtyI = Qty

                ' If the lookup failed and the caller gave a price (zero counts with a promotion
                ' code or recognition ID), the item is still added, but it carries only the
                ' values passed in by the caller.
                If Not (DBConcession.ItemID Is Nothing) Then
                    .ItemHOPK = DBConcession.ItemHOPK
                    .Item_strItemDescription = DBConcession.Description
                    .Item_strItemDescriptionAlt = DBConcession.AltDescription
                    .OrderI_intSequenceI = DBConcession.SequenceNumber
                    ' A caller price of zero stays zero when a promotion code or recognition ID is
                    ' present and otherwise takes the catalogue price; a non-zero caller price is
                    ' applied further down. Example: catalogue 450 and caller 0 with no codes
                    ' gives 450, caller 0 with a promotion code gives 0, and caller 300 gives 300.
                    If PriceInCents = 0 And Not String.IsNullOrEmpty(PromoCode) Then
                        'set by the caller
                        .OrderI_intPriceInCentsI = PriceInCents
                    ElseIf (PriceInCents = 0 AndAlso Not String.IsNullOrEmpty(RecognitionID)) Then
                        .OrderI_intPriceInCentsI = PriceInCents
                    ElseIf PriceInCents = 0 Then
                        'get from the database
                        .OrderI_intPriceInCentsI = DBConcession.PriceInCents
                    End If
                    ' Items inside a package group are never shipped on their own, whatever the
                    ' catalogue says.
                    If PackageGroupNo > 0 Then
                        .ShippingCodeI = "N"
                    Else
                        .ShippingCodeI = DBConcession.ShippingCode
                    End If
                    .VoucherBarcodeI = DBConcession.VoucherBarcode
                    .PickupRequired = DBConcession.PickupRequired
                End If

                ' The values from here on always come from the caller, whether or not the
                ' catalogue row was found.
                .OrderI_intInventoryIdI = InventoryID
                .OrderI_strStatusI = Status
                .OrderI_intPackageGroupNoI = PackageGroupNo
                .OrderI_strParentTTypeCodeI = ParentTTypeCode
                .STax_strCodeI = TaxCode


                .SessionID = SessionID
                .BackOrder = BackOrder

                ' Delivery codes are dropped for items that are neither shipped nor picked up.
                ' When the catalogue row was missing, ShippingCode and PickupRequired keep
                ' whatever the new Concession holds.
                If .ShippingCode = "N" AndAlso .PickupRequired = False Then
                    .DeliveryCodeI = ""
                Else
                    .DeliveryCodeI = DeliveryCode
                End If

                .PromotionCode = PromoCode
                .PromotionReportCode = PromoReportCode
                ' Applied last, so a non-zero caller price overrides the catalogue price set
                ' above.
                If PriceInCents <> 0 Then .OrderI_intPriceInCentsI = PriceInCents
                .DiscountPriceI = DiscountPrice
                .DiscountQtyI = DiscountQty
                .ApplyDiscount = ApplyDiscount
                .DiscountPointsCostI = DiscountLtyPointsCost
                .DiscountCodeToApplyI = DiscountReportCode
                .LoyaltyRecognitionId = RecognitionID
                .IsLoyaltyMembershipActivation = IsLoyaltyMembershipActivation
                .LoyaltyRecognitionSequence = LoyaltyRecognitionSequence
                .HeadOfficeItemCode = HeadOfficeItemCode

                If PurchaseType IsNot Nothing Then
                    .PurchaseType = PurchaseType
                End If

                .GetBarcodeFromVGC = GetBarcodeFromVGC
                .ItemDeliveryInfo = ItemDeliveryInfo

            End With
            ' Appended only after every field is set, so a failure above leaves the list
            ' unchanged.
            List.Add(oConcessions)

            Add = oConcessions
        Catch oEx As System.Exception
            Utility.ErrorMgr(ErrorTypes.CALREVELError, oEx.Message.ToString(), CLASSNAME & "Add", msConfigUtilAppName)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the cached row for ItemID when present, otherwise reads it through DataServices and
    ''' stores it in a new slot. Failures return an empty structure whose ItemID is Nothing, which
    ''' Add treats as not found.
    ''' </summary>
    Private Function GetConcessionItemData(ByVal ItemID As String) As structConcessionItem

        Dim bCalledFromDB As Boolean
        Dim nUBound As Integer
        Dim count As Integer
        Dim oDS As DataSet
        Dim oDataRow As DataRow
        Dim strError As String = ""

        ' Created on every call, even a cache hit, and disposed in the Finally block, which also
        ' runs for the early exits inside Try.
        Dim oDataServices As New DataServices(msConfigUtilAppName, msConnectionString)

        nUBound = 0
        count = 0
        bCalledFromDB = False

        Try
            ' The flag is cleared only when the cache does not exist yet; on that first call the
            ' array gets one empty slot at index 0 and the search is skipped.
            bCalledFromDB = True

            ' Get from previous calls
            If mstructConcessionItems Is Nothing Then ReDim mstructConcessionItems(0) : count = 0 : bCalledFromDB = False

            If bCalledFromDB Then
                ' get the bounds of the array or make sure that you start searching
                ' on the first row 
                nUBound = mstructConcessionItems.GetUpperBound(0)

                ' find the item in the array of concession items
                For count = 0 To nUBound
                    ' A match leaves the loop at once; when none matches, the For loop leaves
                    ' count at nUBound + 1, the index of the slot added next. Example: with two
                    ' cached items (bounds 0 to 1), a miss ends with count = 2 and the array grows
                    ' to three slots.
                    If mstructConcessionItems(count).ItemID = ItemID Then
                        ' found it so return it
                        GetConcessionItemData = mstructConcessionItems(count)
                        Exit Function
                    End If
                Next count
            End If

            ' Not found, so get from DB
            ReDim Preserve mstructConcessionItems(count)

            ' Get from DB
            If (Not oDataServices.EstablishConnection(strError)) Then
                ' The slot added above stays empty when the connection or read fails; it never
                ' matches a later search because Add rejects an empty item ID before calling here,
                ' and the next miss adds a slot after it.
                Utility.ErrorMgr(ErrorTypes.CALREVELError, "Failed to Connect to DB" & strError, CLASSNAME & "GetConcessionItemData", msConfigUtilAppName)
                Return Nothing
            End If

            ' Only the first row of the first table is used.
            oDS = oDataServices.GetConcessionItem(msCinemaId, ItemID, msClientId, strError)
            If oDS Is Nothing Then Return Nothing
            If oDS.Tables(0).Rows.Count < 1 Then Return Nothing

            oDataRow = oDS.Tables(0).Rows(0)
            If oDataRow Is Nothing Then Return Nothing

            ' Return to caller
            With mstructConcessionItems(count)

                .ItemHOPK = CType(oDataRow("HOPK"), String)
                .Description = CType(oDataRow("Item_strDescription"), String)
                .AltDescription = CType(oDataRow("Item_strItemDescriptionAlt"), String)
                If oDS.Tables(0).Columns.Contains("PButton_intID") Then
                    ' The sequence number is optional in the result; a missing column or a null
                    ' value gives 0.
                    .SequenceNumber = CType(Global.Calrevel.Common.Utility.CNull(oDataRow("PButton_intID"), 0), Integer)
                Else
                    .SequenceNumber = 0
                End If
                .PriceInCents = CType(oDataRow("Item_intPrice"), Integer)
                ' A null shipping method counts as N, the value the rest of the class treats as
                ' not shipped.
                .ShippingCode = CType(Utility.Nz(oDataRow("Item_strShippingMethod"), "N"), String)
                ' The barcode is kept only for shipping method V; every other method stores an
                ' empty string.
                .VoucherBarcode = CType(IIf(Utility.Nz(oDataRow("Item_strShippingMethod"), "N") = "V", Utility.Nz(oDataRow("Item_strBarcode"), ""), ""), String)
                ' Pickup is required only for Y in either case; null or any other value gives
                ' False.
                .PickupRequired = String.Equals(oDataRow.Field(Of String)("Item_strPickupRequired"), "Y", StringComparison.OrdinalIgnoreCase)
                ' ItemID is written last, so the slot counts as filled only after every column has
                ' been read without error.
                .ItemID = ItemID
            End With

            Return mstructConcessionItems(count)

        Catch oEx As System.Exception
            ' Column or cast errors land here and return an empty structure, which Add reports as
            ' a missing item unless the caller supplied a price or code.
            Utility.ErrorMgr(ErrorTypes.CALREVELError, oEx.Message.ToString(), CLASSNAME & "GetConcessionItemData", msConfigUtilAppName)
            Return Nothing
        Finally
            If oDataServices IsNot Nothing Then
                oDataServices.Dispose()
                oDataServices = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Writes one conc element per item with a positive quantity into the writer, which must
    ''' already be inside the parent element. The running count numbers delivery IDs across child
    ''' and parent items, and when any branch advanced it the delivery elements are written
    ''' afterwards.
    ''' </summary>
    Friend Sub BuildConcessionsXMLString(ByRef XMLTextWriter As System.Xml.XmlTextWriter)


        ' Add the Concession XML string to the Order XML string
        Dim count As Integer = 0

        ' Process all of the items in the collection
        For Each oConcession As Concession In List

            ' Items with zero or negative quantity are left out entirely, and BuildDeliveryInfoXml
            ' skips them the same way.
            If oConcession.OrderI_intQty > 0 Then

                XMLTextWriter.WriteStartElement("conc")
                XMLTextWriter.WriteElementString("itemid", oConcession.Item_strItemId)

                If Not oConcession.ParentItemId Is Nothing Then
                    XMLTextWriter.WriteElementString("optparentitemid", oConcession.ParentItemId)
                End If

                ' Package children are nested in a package element inside the parent's conc; each
                ' child with delivery information takes the next counter value before its parent
                ' does.
                If Not oConcession.PackageChildItems Is Nothing AndAlso oConcession.PackageChildItems.Count > 0 Then
                    XMLTextWriter.WriteStartElement("package")
                    For Each doProcess As ConcessionPackageChildItem In oConcession.PackageChildItems
                        XMLTextWriter.WriteStartElement("conc")
                        XMLTextWriter.WriteElementString("itemid", doProcess.ItemId)
                        XMLTextWriter.WriteElementString("qty", doProcess.Quantity)
                        XMLTextWriter.WriteElementString("price", doProcess.PriceInCents)

                        If Not doProcess.ParentAlternateItemId Is Nothing Then
                            XMLTextWriter.WriteElementString("optparentitemid", doProcess.ParentAlternateItemId)
                        End If

                        If Not doProcess.ItemDeliveryInfo Is Nothing Then
                            count += 1
                            ' The delivery ID is the session ID, a dot and the counter, so session
                            ' 1234 with count 3 gives 1234.3; the same text is rebuilt later in
                            ' BuildDeliveryInfoElementXml.
                            XMLTextWriter.WriteElementString("deliveryid", doProcess.ItemDeliveryInfo.SessionId & "." & count)
                            XMLTextWriter.WriteElementString("comment", doProcess.ItemDeliveryInfo.ItemComment)
                        End If

                        XMLTextWriter.WriteEndElement()
                    Next
                    XMLTextWriter.WriteEndElement()
                End If

                XMLTextWriter.WriteElementString("qty", oConcession.OrderI_intQty)
                XMLTextWriter.WriteElementString("price", oConcession.OrderI_intPriceInCents)

                If oConcession.PromotionCode <> "" Then
                    XMLTextWriter.WriteElementString("promo", oConcession.PromotionCode)
                    ' Reads the parent order's last promotion code, so moParent must be set
                    ' whenever an item carries a promotion code.
                    XMLTextWriter.WriteElementString("disccouponpromocode", moParent.LastPromotionCode)
                End If

                ' Recognition IDs that are empty or "0" are treated as no recognition.
                If oConcession.LoyaltyRecognitionId <> "" And oConcession.LoyaltyRecognitionId <> "0" Then
                    XMLTextWriter.WriteElementString("recogid", oConcession.LoyaltyRecognitionId)
                    XMLTextWriter.WriteElementString("recogsequence", oConcession.LoyaltyRecognitionSequence)
                End If

                If oConcession.LoyaltyBalanceTypeId <> "" Then
                    XMLTextWriter.WriteElementString("baltypeid", oConcession.LoyaltyBalanceTypeId)
                End If

                If oConcession.PromotionCode <> "" Then
                    XMLTextWriter.WriteElementString("discrptcode", oConcession.PromotionReportCode)
                    XMLTextWriter.WriteElementString("discountprice", oConcession.DiscountPrice)
                    ' Example: price 500 and discount price 350 give discountvalue 150; the points
                    ' cost is per unit, so 2.5 points with discount quantity 2 writes 5.
                    XMLTextWriter.WriteElementString("discountvalue", oConcession.OrderI_intPriceInCents - oConcession.DiscountPrice)
                    XMLTextWriter.WriteElementString("discountqty", oConcession.DiscountQty)
                    XMLTextWriter.WriteElementString("pointscost", oConcession.DiscountPointsCost * oConcession.DiscountQty)
                End If

                ' The delivery ID is chosen in this order: explicit delivery information, then a
                ' delivery code on a shipped item, then session "0", then a session known to the
                ' parent order. Only the delivery code branch writes the code itself, without a
                ' counter suffix.
                If Not oConcession.ItemDeliveryInfo Is Nothing Then
                    count += 1
                    XMLTextWriter.WriteElementString("deliveryid", oConcession.ItemDeliveryInfo.SessionId & "." & count)
                    XMLTextWriter.WriteElementString("comment", oConcession.ItemDeliveryInfo.ItemComment)
                Else
                    If oConcession.DeliveryCode <> "" And oConcession.ShippingCode <> "N" Then
                        count += 1
                        XMLTextWriter.WriteElementString("deliveryid", oConcession.DeliveryCode)
                    ElseIf oConcession.SessionID = "0" Then ' Fix for deferred processing
                        ' Session "0" is replaced by the order's first session, and the item's
                        ' SessionID is overwritten so that BuildDeliveryInfoXml later finds that
                        ' session and counts the item again; this call therefore changes the
                        ' collection and must run before that one.
                        If Not moParent.Sessions Is Nothing Then
                            If Not moParent.Sessions(0) Is Nothing Then
                                count += 1
                                Dim seS As Session = moParent.Sessions(0)
                                XMLTextWriter.WriteElementString("deliveryid", CStr(seS.SessionId) & "." & count)
                                oConcession.SessionID = seS.SessionId
                            End If
                        End If
                    ElseIf moParent.Sessions IsNot Nothing AndAlso moParent.Sessions.Session(CInt(oConcession.SessionID)) IsNot Nothing Then
                        ' Reached only when the parent order knows the item's session; an unknown
                        ' session writes no delivery ID and leaves the counter unchanged.
                        count += 1
                        XMLTextWriter.WriteElementString("deliveryid", oConcession.SessionID & "." & count)
                    End If

                End If
                XMLTextWriter.WriteEndElement()

            End If
        Next

        ' The delivery section is written only when some branch above advanced the counter,
        ' including the delivery code branch, which adds no numbered ID.
        If count > 0 Then
            BuildDeliveryInfoXml(XMLTextWriter)
        End If

    End Sub

    ''' <summary>
    ''' A second pass over the same list that writes one delivery element per numbered delivery ID.
    ''' It must advance deliveryCount exactly as BuildConcessionsXMLString advanced its counter, or
    ''' the deliveryid values here would not match those in the conc elements. Example: item A with
    ''' delivery information for session 1234, then item B in session 1234 without it, are numbered
    ''' 1234.1 and 1234.2 in both passes.
    ''' </summary>
    Private Sub BuildDeliveryInfoXml(ByRef xmlTextWriter As System.Xml.XmlTextWriter)
        Dim deliveryCount = 0

        For Each o In List
            If o.OrderI_intQty <= 0 Then Continue For

            If o.PackageChildItems IsNot Nothing Then
                For Each c In o.PackageChildItems
                    If c.ItemDeliveryInfo Is Nothing Then Continue For

                    deliveryCount += 1
                    BuildDeliveryInfoElementXml(xmlTextWriter, c.ItemDeliveryInfo, deliveryCount)
                Next
            End If

            ' An item's own delivery information takes precedence; otherwise a session known to
            ' the parent order produces the older form of the element.
            Dim deliveryInfo = If(o IsNot Nothing, o.ItemDeliveryInfo, Nothing)
            Dim hasDeliveryInfo = deliveryInfo IsNot Nothing
            ' SessionID must convert to an integer here; a "0" was already replaced in the first
            ' pass when the order had a session.
            Dim hasSession = moParent.Sessions IsNot Nothing AndAlso moParent.Sessions.Session(CInt(o.SessionID)) IsNot Nothing

            ' Like the counter in BuildConcessionsXMLString, this one advances only for items
            ' with a positive quantity that were given a delivery ID there.
            If hasDeliveryInfo OrElse hasSession OrElse (o.DeliveryCode <> "" AndAlso o.ShippingCode <> "N") Then
                deliveryCount += 1
            End If

            ' Items counted only through their delivery code get a number but no delivery element,
            ' matching the first pass, where they wrote the code itself.
            If hasDeliveryInfo Then
                BuildDeliveryInfoElementXml(xmlTextWriter, deliveryInfo, deliveryCount)
            ElseIf hasSession Then
                Dim oSession = moParent.Sessions.Session(CInt(o.SessionID))

                'Writing for backwards compatibility with an earlier implementation.
                'If new functionality is not covered by the web client implementation do not include it here.
                xmlTextWriter.WriteStartElement("delivery")
                xmlTextWriter.WriteElementString("deliveryid", o.SessionID & "." & deliveryCount)
                xmlTextWriter.WriteElementString("sessionid", oSession.SessionId)
                ' The session time is written as fourteen digits, year through seconds, with no
                ' separators.
                xmlTextWriter.WriteElementString("deliverydatetime", oSession.SessionTime.ToString("yyyyMMddHHmmss"))

                ' Only the first ticket's row and seat are written, and only when the session has
                ' tickets.
                If oSession.Tickets.Count > 0 Then
                    xmlTextWriter.WriteElementString("rowseat", oSession.Tickets(0).SeatRowId & " - " & oSession.Tickets(0).SeatNum)
                End If

                xmlTextWriter.WriteEndElement()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one delivery element from per-item delivery information; the deliveryid text is built
    ''' exactly as in BuildConcessionsXMLString so that the two can be matched.
    ''' </summary>
    Private Sub BuildDeliveryInfoElementXml(ByRef xmlTextWriter As System.Xml.XmlTextWriter, ByRef itemDeliveryInfo As ItemDeliveryInfo, ByVal deliveryCount As Integer)
        xmlTextWriter.WriteStartElement("delivery")
        xmlTextWriter.WriteElementString("deliveryid", itemDeliveryInfo.SessionId & "." & deliveryCount)
        xmlTextWriter.WriteElementString("sessionid", itemDeliveryInfo.SessionId)
        xmlTextWriter.WriteElementString("deliverywindowdesc", itemDeliveryInfo.DeliveryWindowDescription)
        xmlTextWriter.WriteElementString("deliverywindow", itemDeliveryInfo.DeliveryWindowValue)
        ' The order comment goes here, while the conc element carries the item comment.
        xmlTextWriter.WriteElementString("comment", itemDeliveryInfo.OrderComment)

        ' Aggregate throws on an empty sequence, so the seats are checked first; the result joins
        ' row-seat pairs with spaces, for example seats A/1 and A/2 give "A-1 A-2".
        If itemDeliveryInfo.Seats.Any() Then
            Dim rowSeatString = itemDeliveryInfo.Seats.Select(Function(s) String.Format("{0}-{1}", s.RowId, s.SeatNumber)).Aggregate(Function(a, b) a & " " & b)
            xmlTextWriter.WriteElementString("rowseat", rowSeatString)
        End If

        xmlTextWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Besides gifts, skips items whose barcode comes from a VGC and items that are neither shipped
    ''' nor picked up, the same rule Add uses when it clears delivery codes.
    ''' </summary>
    Public Sub SetDeliveryCodeNonGift(ByVal deliveryCode As String)
        ' Sets the delivery code for all items that are not gifts.
        For Each oConcession As Concession In List
            If Not oConcession.IsGift AndAlso Not oConcession.GetBarcodeFromVGC AndAlso (oConcession.ShippingCode <> "N" OrElse oConcession.PickupRequired) Then
                oConcession.DeliveryCodeI = deliveryCode
            End If
        Next
    End Sub

    Public Sub SetDeliveryCodeAll(ByVal DeliveryCode As String)
        ' Sets the delivery code for all items.
        For Each oConcession As Concession In List
            ' Uses the same shipped-or-pickup test as Add, so non-shipped items without pickup
            ' keep an empty code.
            If oConcession.ShippingCode <> "N" OrElse oConcession.PickupRequired Then
                oConcession.DeliveryCodeI = DeliveryCode
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the code on one item found by inventory ID. InventoryID is converted to Integer for
    ''' ItemById, so a non-numeric value raises an exception instead of returning ITEM_NOT_FOUND.
    ''' </summary>
    Public Function SetDeliveryCode(ByVal InventoryID As String, ByVal DeliveryCode As String, ByRef Outcome As String) As SetDeliveryCodeResult

        Dim oConcession As Concession

        oConcession = ItemById(InventoryID)

        ' Make sure that the InventoryID in fact refers to a concession item.
        If oConcession Is Nothing Then
            Outcome = "Inventory ID not found within concession collection."
            Return SetDeliveryCodeResult.ITEM_NOT_FOUND
        End If

        ' Make sure that the item is to be shipped.
        If oConcession.ShippingCode = "N" Then
            ' Only the shipping code is tested here, so an item with shipping code N that requires
            ' pickup is refused, unlike in the two bulk setters.
            Outcome = "Item is not to be shipped."
            Return SetDeliveryCodeResult.ITEM_NOT_SHIPPED
        End If

        ' Set the Delivery Code and return.
        oConcession.DeliveryCodeI = DeliveryCode
        Outcome = "OK"
        Return SetDeliveryCodeResult.OK

    End Function

    ''' <summary>
    ''' True when any item has status S; an empty collection gives False.
    ''' </summary>
    Public Function HasAnyConcessionsOrderedAtCinema() As Boolean
        ' This function does not tell us the status of the order.
        Return Me.Cast(Of Concession)().Any(Function(conc) conc.OrderI_strStatus = "S")
    End Function

    Friend Function HasDeliveryCode(ByVal DeliveryCode As String) As Boolean
        ' Returns true if the specified delivery code has already been used.
        For Each oConcession As Concession In List
            ' An empty argument also matches items whose code was cleared or never set.
            If oConcession.DeliveryCode = DeliveryCode Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' When no item matches, the loop ends without a Return and the function gives the default
    ''' False.
    ''' </summary>
    Public Function HasItemsForShipping() As Boolean
        ' Returns true if any of the concession items are to be shipped to the customer
        For Each oConcession As Concession In List
            If oConcession.ShippingCode <> "N" Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' As in HasItemsForShipping, falling out of the loop yields the default False.
    ''' </summary>
    Public Function HasItemsOnBackorder() As Boolean
        ' Returns true if there is any item on the order which is on backorder.
        For Each oConcession As Concession In List
            If oConcession.BackOrder Then
                Return True
            End If
        Next
    End Function

    Public Function HasPickupRequiredItem() As Boolean
        ' Returns true if there is any item on the order which is to be picked up by the customer.
        For Each oConcession As Concession In List
            If oConcession.PickupRequired Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Walks backwards so that RemoveAt does not shift items not yet visited; every item in the
    ''' session is removed.
    ''' </summary>
    Public Function RemoveBySession(ByVal SessionId As String) As Boolean
        ' Used by the Reload Seats functionality
        Dim bRemoved As Boolean = False
        For ctr As Integer = Me.List.Count - 1 To 0 Step -1
            If Me.Item(ctr).SessionID = SessionId Then
                List.RemoveAt(ctr)
                bRemoved = True
            End If
        Next
        Return bRemoved
    End Function

    ''' <summary>
    ''' Removes only the matching item with the highest index and stops; with no match the function
    ''' gives the default False.
    ''' </summary>
    Public Function RemoveByItemID(ByVal ItemID As String) As Boolean
        ' Used by the Reload Seats functionality
        For ctr As Integer = Me.List.Count - 1 To 0 Step -1
            If Me.Item(ctr).Item_strItemId = ItemID Then
                List.RemoveAt(ctr)
                Return True
            End If
        Next
    End Function

    '-----------------------------------------------------------------------------------------------'
    '  Name:		ItemsOrdered																	'
    '  Inputs:		None																			'
    '  Returns:	Boolean - True - All items have been successfully ordered						'
    '							  False - There are some items not ordered.							'
    '  Purpose:	checks all items' status and returns true if they are 						'
    '				all filled. This shows whether all items are ordered or not.				'
    '----------------------------------------------------------------------------------------------'
    Friend ReadOnly Property ItemsOrdered() As Boolean
        Get
            Dim nPosition As Integer
            Dim nNumItems As Integer
            Dim oConc As Concession
            Dim oStatus As String

            ' An empty collection skips the loop and reports True.
            nNumItems = List.Count - 1
            ' For each element, check whether its status is filled.
            For nPosition = 0 To nNumItems
                oConc = CType(List(nPosition), Concession)
                oStatus = oConc.OrderI_strStatus
                ' Any non-empty status counts as ordered; items added through the public Add
                ' overloads start with an empty status.
                If oStatus = "" Then
                    ' One of the items is not in a "booked" state.
                    Return False
                End If
            Next nPosition
            Return True
        End Get
    End Property

#End Region

End Class
