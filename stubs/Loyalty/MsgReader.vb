' Stand-in for the maker's loyalty interpreter library: MsgReader, which reads the loyalty
' system's answers (format in LoyaltyXml.vb) into LoyaltyMember and the other classes, written
' from src/'s callers (Order.LoyaltyMemberSearch/LoyaltyMembers/LoyaltyTransactions/TempDataStorage/LoyaltyCards/BookingSearch). Every reader sets the answer's code (0 = OK,
' -1 = no readable answer) and its description; the two text outputs are the response message
' and the error description (both the answer's Description).
Imports Calrevel.Stubs.Loyalty

Namespace Calrevel.Loyalty.Interpreter

    Public Class MsgReader

        Private Shared Function Read(xml As String, ByRef code As Integer, ByRef message As String, ByRef errorDescription As String) As XElement
            Dim root = LoyaltyXml.ParseResponse(xml)
            code = LoyaltyXml.ResponseCode(root)
            message = LoyaltyXml.ResponseDescription(root)
            errorDescription = If(code = 0, "", message)
            Return root
        End Function

        Public Shared Sub Response(xml As String, ByRef code As Integer, ByRef message As String)
            Read(xml, code, message, "")
        End Sub

        Public Shared Sub Response(xml As String, ByRef code As Integer, ByRef message As String, ByRef errorDescription As String)
            Read(xml, code, message, errorDescription)
        End Sub

        ''' <summary>The member of the answer; Nothing when the code is not 0 or there is no member.</summary>
        Public Shared Function LoadMemberData(xml As String, ByRef code As Integer, ByRef message As String, ByRef errorDescription As String) As LoyaltyMember
            Dim root = Read(xml, code, message, errorDescription)
            If code <> 0 Then Return Nothing
            Dim el = root.Element("Member")
            Return If(el Is Nothing, Nothing, LoyaltyXml.MemberFromXml(el))
        End Function

        Public Shared Function LoadMemberList(xml As String, ByRef count As Integer, ByRef errorDescription As String) As MemberDetailsList
            Dim code As Integer, message As String = ""
            Dim root = Read(xml, code, message, errorDescription)
            Dim list As New MemberDetailsList()
            If root IsNot Nothing Then list.AddRange(root.Elements("Members").Elements("Member").Select(Function(m) LoyaltyXml.MemberFromXml(m)))
            count = list.Count
            Return list
        End Function

        Public Shared Function LoadLoyaltyReferenceData(xml As String, ByRef code As Integer, ByRef errorDescription As String) As LoyaltyReferenceData
            Dim message As String = ""
            Dim root = Read(xml, code, message, errorDescription)
            If code <> 0 Then Return Nothing
            Dim el = root.Element("ReferenceData")
            Dim data As New LoyaltyReferenceData()
            If el Is Nothing Then Return data
            Dim items = Function(name As String) el.Elements(name).Elements("Item").Select(Function(x) LoyaltyXml.ReadObject(Of ReferenceItem)(x)).ToList()
            data.Clubs = items("Clubs") : data.BalanceTypes = items("BalanceTypes") : data.Titles = items("Titles")
            data.Genders = items("Genders") : data.Genres = items("Genres") : data.CinemaSites = items("CinemaSites")
            Return data
        End Function

        Public Shared Function NextCardNumber(xml As String, ByRef code As Integer, ByRef message As String, ByRef errorDescription As String) As String
            Dim root = Read(xml, code, message, errorDescription)
            Return LoyaltyXml.GetValue(root, "CardNumber")
        End Function

        Public Shared Sub TransPts(xml As String, ByRef transactionId As String, ByRef sequenceNo As String, ByRef pointId As String,
                                   ByRef code As Integer, ByRef message As String, ByRef errorDescription As String)
            Dim root = Read(xml, code, message, errorDescription)
            transactionId = LoyaltyXml.GetValue(root, "TransactionId")
            sequenceNo = LoyaltyXml.GetValue(root, "SequenceNo")
            pointId = LoyaltyXml.GetValue(root, "PointId")
        End Sub

        Public Shared Sub ActivateMember(xml As String, ByRef code As Integer, ByRef message As String, ByRef errorDescription As String)
            Read(xml, code, message, errorDescription)
        End Sub

        ''' <summary>The id of the hold that ValidateRecognition made.</summary>
        Public Shared Function ValidateRecognition(xml As String, ByRef code As Integer, ByRef message As String) As String
            Dim root = Read(xml, code, message, "")
            Return LoyaltyXml.GetValue(root, "TransactionId")
        End Function

        Public Shared Function LoadMemberTransactionHistory(xml As String) As IEnumerable(Of MemberTransaction)
            Dim root = LoyaltyXml.ParseResponse(xml)
            If root Is Nothing Then Return New List(Of MemberTransaction)
            Return root.Elements("Transactions").Elements("Transaction").Select(Function(t) LoyaltyXml.ReadObject(Of MemberTransaction)(t)).ToList()
        End Function

        ''' <summary>The reward items (concession recognitions) of a ManualRecognition answer.</summary>
        Public Shared Function LoadRewardItems(xml As String) As List(Of Concession)
            Dim root = LoyaltyXml.ParseResponse(xml)
            If root Is Nothing Then Return New List(Of Concession)
            Return root.Elements("RewardItems").Elements("Concession").Select(Function(t) LoyaltyXml.ReadObject(Of Concession)(t)).ToList()
        End Function

    End Class

End Namespace
