' Holds the data for one seat on a booking: area, row and seat labels, grid position, ticket type
' and identifiers, plus a package group number and parent ticket type code. Every field starts as
' an empty string or zero. The only derived value, IsTicketPackage, reads the group number and the
' parent code together.
Imports System.Diagnostics

''' <summary>
''' Class to represent 1 ticket/seat
''' </summary>
<DebuggerDisplay("TT{TicketTypeCode} PTT{ParentTicketTypeCode} PG{PackageGroupNum} - ({Row}/{Seat})")> _
Public Class CinemaSeat

    ''' <summary>
    ''' String fields start as "" rather than Nothing, so lengths can be read without a null check
    ''' as long as no setter is given Nothing.
    ''' </summary>
    Private msAreaCatCode As String = ""
    Private mnAreaNum As Integer = 0
    Private msTicketTypeCode As String = ""
    Private msAreaDesc As String = ""
    Private msGridSeatRowID As String = ""
    Private msGridSeatNum As String = ""
    Private msRow As String = ""
    Private msSeat As String = ""
    Private mnPackageGroupNum As Integer = 0
    Private msParentTicketTypeCode As String = ""
    ''' <summary>
    ''' The ticket id and sequence number are stored as Long, but their properties only take and
    ''' return Integer. Any stored value therefore always fits the CInt in their getters.
    ''' </summary>
    Private mnTicketID As Long = 0
    Private mnSequenceNum As Long = 0
    ''' <summary>
    ''' Starts False. Only code in the same assembly can read or change it, through the Friend
    ''' AccountedFor property.
    ''' </summary>
    Private mbAccountedFor As Boolean 'flag for while applying discounts.

    Friend Property AccountedFor() As Boolean
        Get
            Return mbAccountedFor
        End Get
        Set(ByVal Value As Boolean)
            mbAccountedFor = Value
        End Set
    End Property

    Public Property AreaCatCode() As String
        Get
            Return msAreaCatCode
        End Get
        Set(ByVal Value As String)
            msAreaCatCode = Value
        End Set
    End Property
    Public Property AreaNum() As Integer
        Get
            Return mnAreaNum
        End Get
        Set(ByVal Value As Integer)
            mnAreaNum = Value
        End Set
    End Property
    Public Property TicketID() As Integer
        Get
            Return CInt(mnTicketID)
        End Get
        Set(ByVal Value As Integer)
            mnTicketID = Value
        End Set
    End Property
    Public Property SequenceNum() As Integer
        Get
            Return CInt(mnSequenceNum)
        End Get
        Set(ByVal Value As Integer)
            mnSequenceNum = Value
        End Set
    End Property
    Public ReadOnly Property IsTicketPackage() As Boolean
        Get
            ' And does not short-circuit, so ParentTicketTypeCode.Length is evaluated even when
            ' the group number is zero; the parent code must therefore not be set to Nothing.
            ' Group 2 with parent "X" gives True. Group 2 with parent "", or group 0 with parent
            ' "X", gives False.
            If mnPackageGroupNum > 0 And ParentTicketTypeCode.Length > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Property PackageGroupNum() As Integer
        Get
            Return mnPackageGroupNum
        End Get
        Set(ByVal Value As Integer)
            mnPackageGroupNum = Value
        End Set
    End Property

    Public Property ParentTicketTypeCode() As String
        Get
            Return msParentTicketTypeCode
        End Get
        Set(ByVal Value As String)
            msParentTicketTypeCode = Value
        End Set
    End Property

    Public Property TicketTypeCode() As String
        Get
            Return msTicketTypeCode
        End Get
        Set(ByVal Value As String)
            msTicketTypeCode = Value
        End Set
    End Property

    Public Property AreaDesc() As String
        Get
            Return msAreaDesc
        End Get
        Set(ByVal Value As String)
            msAreaDesc = Value
        End Set
    End Property

    Public Property GridSeatRowId() As String
        Get
            Return msGridSeatRowID
        End Get
        Set(ByVal Value As String)
            msGridSeatRowID = Value
        End Set
    End Property
    Public Property GridSeatNum() As String
        Get
            Return msGridSeatNum
        End Get
        Set(ByVal Value As String)
            msGridSeatNum = Value
        End Set
    End Property

    Public Property Row() As String
        Get
            Return msRow
        End Get
        Set(ByVal Value As String)
            msRow = Value
        End Set
    End Property
    Public Property Seat() As String
        Get
            Return msSeat
        End Get
        Set(ByVal Value As String)
            msSeat = Value
        End Set
    End Property

End Class
