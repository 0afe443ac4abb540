' Carries one loyalty request and its reply as plain values. Card type, request type, settings and
' request data describe the request. Return data, a numeric result, a step list, a completion flag
' and an outcome describe the reply. Every member is a public read/write property over its own
' field, with no validation, and no property derives its value from another.
Option Strict On

Public Class LoyaltyAsynchData
    Private m_strCardType As String = ""
    Private m_strRequestType As String = ""
    Private m_strSettings As String = ""
    Private m_strRequestData As String = ""
    Private m_strReturnData As String = ""
    ''' <summary>
    ''' Starts at -20000 rather than 0, so an object whose Result was never assigned reads -20000,
    ''' not 0.
    ''' </summary>
    Private m_intResult As Integer = -20000
    Private m_strStepList As String = ""
    ''' <summary>
    ''' Has no initialiser, but a Boolean field defaults to False, so RequestComplete reads False
    ''' until it is set.
    ''' </summary>
    Private m_blnRequestComplete As Boolean
    Private m_strOutcome As String = ""
    ''' <summary>
    ''' Like the other string fields, this starts as an empty string, so readers get an empty value
    ''' rather than Nothing until one is assigned.
    ''' </summary>
    Private m_strRequestDataItemNodes As String = ""

    Public Property CardType() As String
        Get
            Return m_strCardType
        End Get
        Set(ByVal Value As String)
            m_strCardType = Value
        End Set
    End Property


    Public Property RequestType() As String
        Get
            Return m_strRequestType
        End Get
        Set(ByVal Value As String)
            m_strRequestType = Value
        End Set
    End Property

    Public Property Settings() As String
        Get
            Return m_strSettings
        End Get
        Set(ByVal Value As String)
            m_strSettings = Value
        End Set
    End Property


    Public Property RequestData() As String
        Get
            Return m_strRequestData
        End Get
        Set(ByVal Value As String)
            m_strRequestData = Value
        End Set
    End Property


    Public Property ReturnData() As String
        Get
            Return m_strReturnData
        End Get
        Set(ByVal Value As String)
            m_strReturnData = Value
        End Set
    End Property

    Public Property Result() As Integer
        Get
            Return m_intResult
        End Get
        Set(ByVal Value As Integer)
            m_intResult = Value
        End Set
    End Property


    Public Property StepList() As String
        Get
            Return m_strStepList
        End Get
        Set(ByVal Value As String)
            m_strStepList = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here sets this flag when Result or Outcome changes, so a caller must set it
    ''' explicitly.
    ''' </summary>
    Public Property RequestComplete() As Boolean
        Get
            Return m_blnRequestComplete
        End Get
        Set(ByVal Value As Boolean)
            m_blnRequestComplete = Value
        End Set
    End Property

    Public Property Outcome() As String
        Get
            Return m_strOutcome
        End Get
        Set(ByVal Value As String)
            m_strOutcome = Value
        End Set
    End Property

    Public Property RequestDataItemNodes() As String
        Get
            Return m_strRequestDataItemNodes
        End Get
        Set(ByVal Value As String)
            m_strRequestDataItemNodes = Value
        End Set
    End Property

End Class
