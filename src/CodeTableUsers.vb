' Holds the delivery details for one order: a delivery method code, comments, a gift message and
' gift-wrap flag, and two matching blocks of name, company, four address lines, town, country,
' postcode, phone and email, one for billing and one for delivery. Only code in this assembly can
' create a Delivery or write its ID and order code, through the _I setters, while outside callers
' can only read those two values. Every other field is a public read/write property. DeliveryData
' carries the same editable properties without an ID, and any caller can create one. Neither class
' checks values or copies them between the billing and delivery blocks.
Option Strict On

''' <summary>
''' Every field starts at a non-null default (0, empty string or False), so a new Delivery reads as
''' blank rather than Nothing until something assigns a value. No setter checks its input, so a
''' setter given Nothing stores Nothing.
''' </summary>
Public Class Delivery 'Key to DB table Scheduling

    ''' <summary>
    ''' Stays 0 until DeliveryID_I is assigned, so a reader that sees 0 cannot tell an unset ID from
    ''' one explicitly set to 0.
    ''' </summary>
    Private m_intDeliveryID As Integer = 0          'Scheduling_ID
    Private m_strDeliveryOrderCode As String = ""   'Scheduling_Code
    ''' <summary>
    ''' Unlike the ID and order code above, this field and every field below it is exposed through a
    ''' public read/write property with no Friend restriction.
    ''' </summary>
    Private m_strDeliveryMethodCode As String = ""
    Private m_strComment As String = ""
    Private m_strGiftMessage As String = ""
    ''' <summary>
    ''' Defaults to False, so IsGiftWrapped is off unless a caller turns it on. It is stored
    ''' separately from the gift message, so a message can exist without wrapping and wrapping
    ''' without a message.
    ''' </summary>
    Private m_blnGiftWrap As Boolean = False
    ''' <summary>
    ''' Billing block: these eleven fields (name, company, four address lines, town, country,
    ''' postcode, phone, email) match the delivery block below one for one, and nothing keeps the
    ''' two in step.
    ''' </summary>
    Private m_strBillingName As String = ""
    Private m_strBillingCompanyName As String = ""
    ''' <summary>
    ''' The four address lines are separate fields rather than a list, and any line left unset reads
    ''' back as an empty string.
    ''' </summary>
    Private m_strBillingAddress1 As String = ""
    Private m_strBillingAddress2 As String = ""
    Private m_strBillingAddress3 As String = ""
    Private m_strBillingAddress4 As String = ""
    Private m_strBillingTown As String = ""
    Private m_strBillingCountry As String = ""
    Private m_strBillingPostCode As String = ""
    Private m_strBillingPhoneNo As String = ""
    Private m_strBillingEmail As String = ""
    ''' <summary>
    ''' Delivery block: its fields change only through their own setters, so a caller that wants the
    ''' delivery address to equal the billing address must copy each of the eleven values itself.
    ''' </summary>
    Private m_strDeliveryName As String = ""
    Private m_strDeliveryCompanyName As String = ""
    Private m_strDeliveryAddress1 As String = ""
    Private m_strDeliveryAddress2 As String = ""
    Private m_strDeliveryAddress3 As String = ""
    Private m_strDeliveryAddress4 As String = ""
    Private m_strDeliveryTown As String = ""
    Private m_strDeliveryCountry As String = ""
    Private m_strDeliveryPostCode As String = ""
    Private m_strDeliveryPhoneNo As String = ""
    Private m_strDeliveryEmail As String = ""

    ''' <summary>
    ''' Friend scope means code outside this assembly can neither create a Delivery nor inherit from
    ''' it, because a derived class would have to call this constructor. External code only receives
    ''' instances built here.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Read-only for everyone. The only write path is the Friend DeliveryID_I below, so public code
    ''' can read the ID but never change it.
    ''' </summary>
    Public ReadOnly Property DeliveryID() As Integer
        Get
            Return m_intDeliveryID
        End Get
    End Property
    ''' <summary>
    ''' Write-only and Friend, so assembly code sets the ID here after creating the instance. This
    ''' name has no getter, so reads must go through DeliveryID.
    ''' </summary>
    Friend WriteOnly Property DeliveryID_I() As Integer
        Set(ByVal Value As Integer)
            m_intDeliveryID = Value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same split as the ID: anyone can read it, but only assembly code can write it,
    ''' through DeliveryOrderCode_I. It returns an empty string until that setter runs.
    ''' </summary>
    Public ReadOnly Property DeliveryOrderCode() As String
        Get
            Return m_strDeliveryOrderCode
        End Get
    End Property
    ''' <summary>
    ''' Stores the value exactly as given, including Nothing, with no trimming or format check.
    ''' </summary>
    Friend WriteOnly Property DeliveryOrderCode_I() As String
        Set(ByVal Value As String)
            m_strDeliveryOrderCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Has no validation, so any string, including an empty string or Nothing, is accepted as the
    ''' method code.
    ''' </summary>
    Public Property DeliveryMethodCode() As String
        Get
            Return m_strDeliveryMethodCode
        End Get
        Set(ByVal Value As String)
            m_strDeliveryMethodCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by m_strComment. The property and field names differ, which matters when searching
    ''' for every place the comment is stored.
    ''' </summary>
    Public Property DeliveryComments() As String
        Get
            Return m_strComment
        End Get
        Set(ByVal Value As String)
            m_strComment = Value
        End Set
    End Property
    ''' <summary>
    ''' This class applies no length limit or trimming to the gift message.
    ''' </summary>
    Public Property GiftMessage() As String
        Get
            Return m_strGiftMessage
        End Get
        Set(ByVal Value As String)
            m_strGiftMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' A plain flag over m_blnGiftWrap. Setting it neither requires nor clears GiftMessage.
    ''' </summary>
    Public Property IsGiftWrapped() As Boolean
        Get
            Return m_blnGiftWrap
        End Get
        Set(ByVal Value As Boolean)
            m_blnGiftWrap = Value
        End Set
    End Property

    ''' <summary>
    ''' Each billing property from here to BillingEmail reads and writes one field directly. None of
    ''' them falls back to the matching delivery value when empty.
    ''' </summary>
    Public Property BillingName() As String
        Get
            Return m_strBillingName
        End Get
        Set(ByVal Value As String)
            m_strBillingName = Value
        End Set
    End Property
    Public Property BillingCompanyName() As String
        Get
            Return m_strBillingCompanyName
        End Get
        Set(ByVal Value As String)
            m_strBillingCompanyName = Value
        End Set
    End Property
    Public Property BillingAddress1() As String
        Get
            Return m_strBillingAddress1
        End Get
        Set(ByVal Value As String)
            m_strBillingAddress1 = Value
        End Set
    End Property
    Public Property BillingAddress2() As String
        Get
            Return m_strBillingAddress2
        End Get
        Set(ByVal Value As String)
            m_strBillingAddress2 = Value
        End Set
    End Property
    Public Property BillingAddress3() As String
        Get
            Return m_strBillingAddress3
        End Get
        Set(ByVal Value As String)
            m_strBillingAddress3 = Value
        End Set
    End Property
    Public Property BillingAddress4() As String
        Get
            Return m_strBillingAddress4
        End Get
        Set(ByVal Value As String)
            m_strBillingAddress4 = Value
        End Set
    End Property
    Public Property BillingTown() As String
        Get
            Return m_strBillingTown
        End Get
        Set(ByVal Value As String)
            m_strBillingTown = Value
        End Set
    End Property
    Public Property BillingCountry() As String
        Get
            Return m_strBillingCountry
        End Get
        Set(ByVal Value As String)
            m_strBillingCountry = Value
        End Set
    End Property
    ''' <summary>
    ''' The property is spelled Postcode and its field PostCode. VB compares names without regard to
    ''' case, so only callers' readability is affected.
    ''' </summary>
    Public Property BillingPostcode() As String
        Get
            Return m_strBillingPostCode
        End Get
        Set(ByVal Value As String)
            m_strBillingPostCode = Value
        End Set
    End Property
    Public Property BillingPhoneNo() As String
        Get
            Return m_strBillingPhoneNo
        End Get
        Set(ByVal Value As String)
            m_strBillingPhoneNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no email format check.
    ''' </summary>
    Public Property BillingEmail() As String
        Get
            Return m_strBillingEmail
        End Get
        Set(ByVal Value As String)
            m_strBillingEmail = Value
        End Set
    End Property

    ''' <summary>
    ''' Each delivery property from here to DeliveryEmail matches a billing property by name and has
    ''' its own field, so changing a billing value never changes the matching delivery value.
    ''' </summary>
    Public Property DeliveryName() As String
        Get
            Return m_strDeliveryName
        End Get
        Set(ByVal Value As String)
            m_strDeliveryName = Value
        End Set
    End Property

    Public Property DeliveryCompanyName() As String
        Get
            Return m_strDeliveryCompanyName
        End Get
        Set(ByVal Value As String)
            m_strDeliveryCompanyName = Value
        End Set
    End Property
    Public Property DeliveryAddress1() As String
        Get
            Return m_strDeliveryAddress1
        End Get
        Set(ByVal Value As String)
            m_strDeliveryAddress1 = Value
        End Set
    End Property
    Public Property DeliveryAddress2() As String
        Get
            Return m_strDeliveryAddress2
        End Get
        Set(ByVal Value As String)
            m_strDeliveryAddress2 = Value
        End Set
    End Property
    Public Property DeliveryAddress3() As String
        Get
            Return m_strDeliveryAddress3
        End Get
        Set(ByVal Value As String)
            m_strDeliveryAddress3 = Value
        End Set
    End Property
    Public Property DeliveryAddress4() As String
        Get
            Return m_strDeliveryAddress4
        End Get
        Set(ByVal Value As String)
            m_strDeliveryAddress4 = Value
        End Set
    End Property
    Public Property DeliveryTown() As String
        Get
            Return m_strDeliveryTown
        End Get
        Set(ByVal Value As String)
            m_strDeliveryTown = Value
        End Set
    End Property
    Public Property DeliveryCountry() As String
        Get
            Return m_strDeliveryCountry
        End Get
        Set(ByVal Value As String)
            m_strDeliveryCountry = Value
        End Set
    End Property
    ''' <summary>
    ''' Has the same spelling split as BillingPostcode: Postcode on the property, PostCode on the
    ''' field.
    ''' </summary>
    Public Property DeliveryPostcode() As String
        Get
            Return m_strDeliveryPostCode
        End Get
        Set(ByVal Value As String)
            m_strDeliveryPostCode = Value
        End Set
    End Property
    Public Property DeliveryPhoneNo() As String
        Get
            Return m_strDeliveryPhoneNo
        End Get
        Set(ByVal Value As String)
            m_strDeliveryPhoneNo = Value
        End Set
    End Property

    ''' <summary>
    ''' The last of the delivery block. Like BillingEmail, it holds plain text with no check.
    ''' </summary>
    Public Property DeliveryEmail() As String
        Get
            Return m_strDeliveryEmail
        End Get
        Set(ByVal Value As String)
            m_strDeliveryEmail = Value
        End Set
    End Property

End Class

''' <summary>
''' Declares no constructor, so VB supplies a public parameterless one and any caller can create
''' this class, unlike Delivery. It has no ID field or ID property.
''' </summary>
Public Class DeliveryData
    Private m_strDeliveryOrderCode As String = ""  'Scheduling_Code
    ''' <summary>
    ''' The defaults match Delivery's (empty strings and False), so an untouched DeliveryData reads
    ''' back blank rather than Nothing.
    ''' </summary>
    Private m_strDeliveryMethodCode As String = ""
    Private m_strComment As String = ""
    Private m_strGiftMessage As String = ""
    Private m_blnGiftWrap As Boolean = False
    Private m_strBillingName As String = ""
    Private m_strBillingCompanyName As String = ""
    Private m_strBillingAddress1 As String = ""
    Private m_strBillingAddress2 As String = ""
    Private m_strBillingAddress3 As String = ""
    Private m_strBillingAddress4 As String = ""
    Private m_strBillingTown As String = ""
    Private m_strBillingCountry As String = ""
    Private m_strBillingPostCode As String = ""
    Private m_strBillingPhoneNo As String = ""
    Private m_strBillingEmail As String = ""
    Private m_strDeliveryName As String = ""
    Private m_strDeliveryCompanyName As String = ""
    Private m_strDeliveryAddress1 As String = ""
    Private m_strDeliveryAddress2 As String = ""
    Private m_strDeliveryAddress3 As String = ""
    Private m_strDeliveryAddress4 As String = ""
    Private m_strDeliveryTown As String = ""
    Private m_strDeliveryCountry As String = ""
    Private m_strDeliveryPostCode As String = ""
    Private m_strDeliveryPhoneNo As String = ""
    Private m_strDeliveryEmail As String = ""

    ''' <summary>
    ''' The property names and types here match Delivery's editable properties one for one, so
    ''' values can be copied property by property between the two classes. Nothing in this file
    ''' performs that copy.
    ''' </summary>
    Public Property DeliveryMethodCode() As String
        Get
            Return m_strDeliveryMethodCode
        End Get
        Set(ByVal Value As String)
            m_strDeliveryMethodCode = Value
        End Set
    End Property

    Public Property DeliveryComments() As String
        Get
            Return m_strComment
        End Get
        Set(ByVal Value As String)
            m_strComment = Value
        End Set
    End Property
    Public Property GiftMessage() As String
        Get
            Return m_strGiftMessage
        End Get
        Set(ByVal Value As String)
            m_strGiftMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False through m_blnGiftWrap and, as in Delivery, is independent of GiftMessage.
    ''' </summary>
    Public Property IsGiftWrapped() As Boolean
        Get
            Return m_blnGiftWrap
        End Get
        Set(ByVal Value As Boolean)
            m_blnGiftWrap = Value
        End Set
    End Property

    ''' <summary>
    ''' Billing block: eleven plain read/write properties, each over its own field, with no
    ''' validation and no link to the delivery block.
    ''' </summary>
    Public Property BillingName() As String
        Get
            Return m_strBillingName
        End Get
        Set(ByVal Value As String)
            m_strBillingName = Value
        End Set
    End Property
    Public Property BillingCompanyName() As String
        Get
            Return m_strBillingCompanyName
        End Get
        Set(ByVal Value As String)
            m_strBillingCompanyName = Value
        End Set
    End Property
    Public Property BillingAddress1() As String
        Get
            Return m_strBillingAddress1
        End Get
        Set(ByVal Value As String)
            m_strBillingAddress1 = Value
        End Set
    End Property
    Public Property BillingAddress2() As String
        Get
            Return m_strBillingAddress2
        End Get
        Set(ByVal Value As String)
            m_strBillingAddress2 = Value
        End Set
    End Property
    Public Property BillingAddress3() As String
        Get
            Return m_strBillingAddress3
        End Get
        Set(ByVal Value As String)
            m_strBillingAddress3 = Value
        End Set
    End Property
    Public Property BillingAddress4() As String
        Get
            Return m_strBillingAddress4
        End Get
        Set(ByVal Value As String)
            m_strBillingAddress4 = Value
        End Set
    End Property
    Public Property BillingTown() As String
        Get
            Return m_strBillingTown
        End Get
        Set(ByVal Value As String)
            m_strBillingTown = Value
        End Set
    End Property
    Public Property BillingCountry() As String
        Get
            Return m_strBillingCountry
        End Get
        Set(ByVal Value As String)
            m_strBillingCountry = Value
        End Set
    End Property
    ''' <summary>
    ''' The property is spelled Postcode over the field m_strBillingPostCode, as in Delivery.
    ''' </summary>
    Public Property BillingPostcode() As String
        Get
            Return m_strBillingPostCode
        End Get
        Set(ByVal Value As String)
            m_strBillingPostCode = Value
        End Set
    End Property
    Public Property BillingPhoneNo() As String
        Get
            Return m_strBillingPhoneNo
        End Get
        Set(ByVal Value As String)
            m_strBillingPhoneNo = Value
        End Set
    End Property

    Public Property BillingEmail() As String
        Get
            Return m_strBillingEmail
        End Get
        Set(ByVal Value As String)
            m_strBillingEmail = Value
        End Set
    End Property

    ''' <summary>
    ''' Delivery block: matches the billing block property for property, and each setter stores its
    ''' value exactly as given, including Nothing.
    ''' </summary>
    Public Property DeliveryName() As String
        Get
            Return m_strDeliveryName
        End Get
        Set(ByVal Value As String)
            m_strDeliveryName = Value
        End Set
    End Property

    Public Property DeliveryCompanyName() As String
        Get
            Return m_strDeliveryCompanyName
        End Get
        Set(ByVal Value As String)
            m_strDeliveryCompanyName = Value
        End Set
    End Property
    Public Property DeliveryAddress1() As String
        Get
            Return m_strDeliveryAddress1
        End Get
        Set(ByVal Value As String)
            m_strDeliveryAddress1 = Value
        End Set
    End Property
    Public Property DeliveryAddress2() As String
        Get
            Return m_strDeliveryAddress2
        End Get
        Set(ByVal Value As String)
            m_strDeliveryAddress2 = Value
        End Set
    End Property
    Public Property DeliveryAddress3() As String
        Get
            Return m_strDeliveryAddress3
        End Get
        Set(ByVal Value As String)
            m_strDeliveryAddress3 = Value
        End Set
    End Property
    Public Property DeliveryAddress4() As String
        Get
            Return m_strDeliveryAddress4
        End Get
        Set(ByVal Value As String)
            m_strDeliveryAddress4 = Value
        End Set
    End Property
    Public Property DeliveryTown() As String
        Get
            Return m_strDeliveryTown
        End Get
        Set(ByVal Value As String)
            m_strDeliveryTown = Value
        End Set
    End Property
    Public Property DeliveryCountry() As String
        Get
            Return m_strDeliveryCountry
        End Get
        Set(ByVal Value As String)
            m_strDeliveryCountry = Value
        End Set
    End Property
    Public Property DeliveryPostcode() As String
        Get
            Return m_strDeliveryPostCode
        End Get
        Set(ByVal Value As String)
            m_strDeliveryPostCode = Value
        End Set
    End Property
    Public Property DeliveryPhoneNo() As String
        Get
            Return m_strDeliveryPhoneNo
        End Get
        Set(ByVal Value As String)
            m_strDeliveryPhoneNo = Value
        End Set
    End Property

    ''' <summary>
    ''' No member of this class derives one value from another, so each field changes only through
    ''' its own setter.
    ''' </summary>
    Public Property DeliveryEmail() As String
        Get
            Return m_strDeliveryEmail
        End Get
        Set(ByVal Value As String)
            m_strDeliveryEmail = Value
        End Set
    End Property

End Class
