' Holds an order's deliveries as a typed list over CollectionBase and writes them into the order
' XML. The cinema id given to the constructor must be non-empty, or the field-by-field Add logs an
' error and returns Nothing. The DeliveryData overload builds on that Add and reports the result
' as a Boolean. BuildDeliveriesXMLString expects a writer already positioned where the delivery
' elements belong.
Option Strict On
Option Explicit On

Imports System.Xml

Public NotInheritable Class Deliveries
    Inherits CollectionBase

    ''' <summary>
    ''' Checked by the field-by-field Add; an empty value makes it refuse every new delivery.
    ''' </summary>
    Private msCinemaId As String = ""
    Private msUserId As String = ""
    Private msConfigUtilAppName As String = ""
    Private moParent As Order ' Parent order object
    Private msConnectionString As String = ""

    ''' <summary>
    ''' Prefix for the method names passed to the error log.
    ''' </summary>
    Private Const CLASSNAME As String = "Deliveries."


    Friend Sub New(ByVal UserId As String, ByVal CinemaId As String, ByVal AppId As String, ByVal Parent As Order, ByVal ConnectionString As String)
        moParent = Parent
        msCinemaId = CinemaId
        msUserId = UserId
        msConfigUtilAppName = AppId
        msConnectionString = ConnectionString
    End Sub


    ''' <summary>
    ''' Appends an existing Delivery as it is and returns it, read back from the list at the index
    ''' List.Add reports.
    ''' </summary>
    Friend Function Add(ByVal oDelivery As Delivery) As Delivery
        Dim intDeliveryIndex As Integer

        intDeliveryIndex = List.Add(oDelivery)
        Add = CType(List(intDeliveryIndex), Delivery)

    End Function

    ''' <summary>
    ''' Linear search that returns the first delivery whose numeric id equals DeliveryId after CDbl
    ''' conversion; for example, "12" matches id 12. Text that is not a number throws, and no match
    ''' or an empty list returns Nothing.
    ''' </summary>
    Public Function ItemById(ByVal DeliveryId As String) As Delivery
        Dim Index As Integer
        For Index = 0 To List.Count - 1
            If CType(List(Index), Delivery).DeliveryID = CDbl(DeliveryId) Then
                ItemById = CType(List(Index), Delivery)
                Exit Function
            End If
        Next
        ItemById = Nothing
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Delivery
        Get
            ' An index past the end returns Nothing instead of throwing.
            If Index <= List.Count - 1 Then
                Item = CType(List(Index), Delivery)
            Else
                Item = Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Passes id 0 and an empty order code, so the new delivery gets a generated code. Returns
    ''' False when the underlying Add failed and has already logged the error.
    ''' </summary>
    Public Function Add(ByVal DelData As DeliveryData) As Boolean

        If Add(0, "", DelData.DeliveryMethodCode, DelData.DeliveryComments, DelData.GiftMessage, _
               DelData.IsGiftWrapped, DelData.BillingName, DelData.BillingCompanyName, DelData.BillingAddress1, DelData.BillingAddress2, _
               DelData.BillingAddress3, DelData.BillingAddress4, DelData.BillingTown, DelData.BillingCountry, DelData.BillingPostcode, DelData.BillingPhoneNo, _
               DelData.BillingEmail, DelData.DeliveryName, DelData.DeliveryCompanyName, DelData.DeliveryAddress1, DelData.DeliveryAddress2, DelData.DeliveryAddress3, _
               DelData.DeliveryAddress4, DelData.DeliveryTown, DelData.DeliveryCountry, DelData.DeliveryPostcode, DelData.DeliveryPhoneNo, DelData.DeliveryEmail) Is Nothing Then
            Add = False
        Else
            Add = True
        End If

    End Function

    ''' <summary>
    ''' Copies every argument onto a new Delivery and appends it. Failures, including a missing
    ''' cinema id, are caught, logged with the configured app name and turned into a Nothing result,
    ''' so callers must test for Nothing.
    ''' </summary>
    Friend Function Add(ByVal DeliveryID As Integer, ByVal DeliveryOrderCode As String, _
        ByVal DeliveryMethodCode As String, ByVal DeliveryComments As String, ByVal GiftMessage As String, ByVal IsGiftWrapped As Boolean, _
        ByVal BillingName As String, ByVal BillingCompanyName As String, ByVal BillingAddress1 As String, ByVal BillingAddress2 As String, ByVal BillingAddress3 As String, _
        ByVal BillingAddress4 As String, ByVal BillingTown As String, ByVal BillingCountry As String, ByVal BillingPostcode As String, ByVal BillingPhoneNo As String, _
        ByVal BillingEmail As String, ByVal DeliveryName As String, ByVal DeliveryCompanyName As String, ByVal DeliveryAddress1 As String, ByVal DeliveryAddress2 As String, ByVal DeliveryAddress3 As String, _
        ByVal DeliveryAddress4 As String, ByVal DeliveryTown As String, ByVal DeliveryCountry As String, ByVal DeliveryPostcode As String, ByVal DeliveryPhoneNo As String, ByVal DeliveryEmail As String) As Delivery

        Const METHOD_NAME As String = CLASSNAME & "Add"

        Dim oDelivery As Delivery
        Dim sProcedure As String = ""
        Dim iError As Integer = 0

        Try

            ' The throw lands in the Catch below, which sends the missing cinema id through the
            ' same logging as any other failure.
            If msCinemaId = "" Then
                Dim e As New Exception("CALREVEL: Deliveries must be initialised with a Cinema ID")
                Throw e
            End If

            oDelivery = New Delivery
            With oDelivery
                .DeliveryMethodCode = DeliveryMethodCode
                .DeliveryComments = DeliveryComments
                .GiftMessage = GiftMessage
                .IsGiftWrapped = IsGiftWrapped
                .BillingName = BillingName
                .BillingCompanyName = BillingCompanyName
                .BillingAddress1 = BillingAddress1
                .BillingAddress2 = BillingAddress2
                .BillingAddress3 = BillingAddress3
                .BillingAddress4 = BillingAddress4
                .BillingTown = BillingTown
                .BillingCountry = BillingCountry
                .BillingPostcode = BillingPostcode
                .BillingPhoneNo = BillingPhoneNo
                .BillingEmail = BillingEmail
                .DeliveryName = DeliveryName
                .DeliveryCompanyName = DeliveryCompanyName
                .DeliveryAddress1 = DeliveryAddress1
                .DeliveryAddress2 = DeliveryAddress2
                .DeliveryAddress3 = DeliveryAddress3
                .DeliveryAddress4 = DeliveryAddress4
                .DeliveryTown = DeliveryTown
                .DeliveryCountry = DeliveryCountry
                .DeliveryPostcode = DeliveryPostcode
                .DeliveryPhoneNo = DeliveryPhoneNo
                .DeliveryEmail = DeliveryEmail
                .DeliveryID_I = DeliveryID
                ' An empty code is replaced by a fresh GUID with its hyphens removed, 32 hex
                ' characters, so each new delivery gets a distinct code.
                If DeliveryOrderCode = "" Then
                    .DeliveryOrderCode_I = Replace(System.Guid.NewGuid.ToString, "-", "")
                Else
                    .DeliveryOrderCode_I = DeliveryOrderCode
                End If

            End With

            List.Add(oDelivery)
            Add = oDelivery

        Catch ex As Exception
            Utility.ErrorMgr(ErrHandler.Severity.remResolve, ex.Message.ToString(), METHOD_NAME, msConfigUtilAppName)
            Add = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes one delivery element per item, in list order. Each text field is written only when it
    ''' is not empty; VB compares Nothing as equal to an empty string, so Nothing fields are skipped
    ''' too.
    ''' </summary>
    Friend Sub BuildDeliveriesXMLString(ByRef XMLTextWriter As XmlTextWriter)
        Dim intCount As Integer = 0

        For Each delThis As Delivery In List ' For every delivery...

            XMLTextWriter.WriteStartElement("delivery") ' Open delivery tag
            If Not delThis.DeliveryOrderCode = "" Then
                XMLTextWriter.WriteElementString("deliveryid", delThis.DeliveryOrderCode)
            End If
            If Not delThis.DeliveryMethodCode = "" Then
                XMLTextWriter.WriteElementString("deliverymethod", delThis.DeliveryMethodCode)
            End If
            If Not delThis.DeliveryComments = "" Then
                XMLTextWriter.WriteElementString("deliverycomments", delThis.DeliveryComments)
            End If
            If Not delThis.GiftMessage = "" Then
                XMLTextWriter.WriteElementString("giftmessage", delThis.GiftMessage)
            End If
            ' Gift wrap is the one element always written, as Y or N.
            XMLTextWriter.WriteElementString("giftwrap", CStr(IIf(delThis.IsGiftWrapped, "Y", "N")))

            If Not delThis.BillingName = "" Then
                XMLTextWriter.WriteElementString("billingname", delThis.BillingName)
            End If
            If Not delThis.BillingCompanyName = "" Then
                XMLTextWriter.WriteElementString("billingcompanyname", delThis.BillingCompanyName)
            End If
            If Not delThis.BillingAddress1 = "" Then
                XMLTextWriter.WriteElementString("billingaddress1", delThis.BillingAddress1)
            End If
            If Not delThis.BillingAddress2 = "" Then
                XMLTextWriter.WriteElementString("billingaddress2", delThis.BillingAddress2)
            End If
            If Not delThis.BillingAddress3 = "" Then
                XMLTextWriter.WriteElementString("billingaddress3", delThis.BillingAddress3)
            End If
            If Not delThis.BillingAddress4 = "" Then
                XMLTextWriter.WriteElementString("billingaddress4", delThis.BillingAddress4)
            End If
            If Not delThis.BillingTown = "" Then
                ' Town, country and postcode use element names that differ from their property
                ' names, so readers of this XML look for billingaddresstown and the like.
                XMLTextWriter.WriteElementString("billingaddresstown", delThis.BillingTown)
            End If
            If Not delThis.BillingCountry = "" Then
                XMLTextWriter.WriteElementString("billingaddresscountry", delThis.BillingCountry)
            End If
            If Not delThis.BillingPostcode = "" Then
                XMLTextWriter.WriteElementString("billingaddresspostcode", delThis.BillingPostcode)
            End If
            If Not delThis.BillingPhoneNo = "" Then
                XMLTextWriter.WriteElementString("billingphonenumber", delThis.BillingPhoneNo)
            End If
            If Not delThis.BillingEmail = "" Then
                XMLTextWriter.WriteElementString("billingemail", delThis.BillingEmail)
            End If

            If Not delThis.DeliveryName = "" Then
                XMLTextWriter.WriteElementString("deliveryname", delThis.DeliveryName)
            End If
            If Not delThis.DeliveryCompanyName = "" Then
                XMLTextWriter.WriteElementString("deliverycompanyname", delThis.DeliveryCompanyName)
            End If
            If Not delThis.DeliveryAddress1 = "" Then
                XMLTextWriter.WriteElementString("deliveryaddress1", delThis.DeliveryAddress1)
            End If
            If Not delThis.DeliveryAddress2 = "" Then
                XMLTextWriter.WriteElementString("deliveryaddress2", delThis.DeliveryAddress2)
            End If
            If Not delThis.DeliveryAddress3 = "" Then
                XMLTextWriter.WriteElementString("deliveryaddress3", delThis.DeliveryAddress3)
            End If
            If Not delThis.DeliveryAddress4 = "" Then
                XMLTextWriter.WriteElementString("deliveryaddress4", delThis.DeliveryAddress4)
            End If
            If Not delThis.DeliveryTown = "" Then
                XMLTextWriter.WriteElementString("deliveryaddresstown", delThis.DeliveryTown)
            End If
            If Not delThis.DeliveryCountry = "" Then
                XMLTextWriter.WriteElementString("deliveryaddresscountry", delThis.DeliveryCountry)
            End If
            If Not delThis.DeliveryPostcode = "" Then
                XMLTextWriter.WriteElementString("deliveryaddresspostcode", delThis.DeliveryPostcode)
            End If
            If Not delThis.DeliveryPhoneNo = "" Then
                XMLTextWriter.WriteElementString("deliveryphonenumber", delThis.DeliveryPhoneNo)
            End If
            If Not delThis.DeliveryEmail = "" Then
                XMLTextWriter.WriteElementString("deliveryemail", delThis.DeliveryEmail)
            End If
            XMLTextWriter.WriteEndElement() ' Close delivery tag
        Next
    End Sub

    ''' <summary>
    ''' Removes only the first delivery with the id. The loop must exit after RemoveAt, because the
    ''' later items shift down and the upper bound was fixed when the loop started.
    ''' </summary>
    Friend Sub RemoveById(ByVal DeliveryID As Integer)
        Dim intIndex As Integer
        For intIndex = 0 To List.Count - 1
            If CType(List(intIndex), Delivery).DeliveryID = DeliveryID Then
                List.RemoveAt(intIndex)
                Exit For
            End If
        Next intIndex
    End Sub

    ''' <summary>
    ''' Returns True on the first matching order code. With no match, the function ends without a
    ''' Return and gives False, the Boolean default. Nothing and an empty code compare as equal
    ''' here.
    ''' </summary>
    Friend Function HasDeliveryCode(ByVal DeliveryCode As String) As Boolean
        Dim intIndex As Integer
        For intIndex = 0 To List.Count - 1
            If CType(List(intIndex), Delivery).DeliveryOrderCode = DeliveryCode Then
                Return True
            End If
        Next intIndex
    End Function

End Class
