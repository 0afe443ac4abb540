#Region "Imports Statements"

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Calrevel.Common
#End Region

Partial Public NotInheritable Class DataServices
    Implements IDisposable

#Region "Private Variables"

#End Region

#Region "Properties"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Runs spGetInventoryHistory filtered by member email and loyalty member id. It returns the
    ''' procedure's DataSet, or Nothing with a message in Outcome when the connection or the call
    ''' fails.
    ''' </summary>
    Public Function GetConcessionHistory(ByVal MemberEmail As String, ByVal LoyaltyMemberId As String, ByRef Outcome As String) As DataSet

        Dim WorkSQLConn As String = ""
        ' VB array bounds are upper bounds, so (1, 1) is a 2×2 grid. Row 0 holds the parameter
        ' names and row 1 their values, with one column per parameter. Every lookup in this file
        ' builds its parameters this way.
        Dim SqlParams(1, 1) As String
        Outcome = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                ' Whatever text EstablishConnection leaves in WorkSQLConn is appended here, so it
                ' becomes part of the caller's message.
                Outcome = "Could Not Retrieve Order History: " & WorkSQLConn
                Return Nothing
            End If

            ' Populate parameters & run stored procedure           

            SqlParams(0, 0) = "@OrderH_strEmail"
            SqlParams(1, 0) = MemberEmail
            SqlParams(0, 1) = "@OrderH_strLoyaltyMemberId"
            SqlParams(1, 1) = LoyaltyMemberId

            ' The DataSet is returned as GetDataSet produces it, and Outcome is passed through so
            ' GetDataSet can overwrite the OUT_OK set above.
            Return GetDataSet("spGetInventoryHistory", SqlParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            ' The error is logged under the method name while Outcome carries the same exception
            ' message back to the caller.
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetConcessionHistory", msConfigUtilAppName)
            Return Nothing
        Finally
            ' Finally runs on every exit, including the early Return inside the connection check
            ' and the Return of the DataSet, so Dispose is called after each call to this method.
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up one concession item for a cinema and client through spGetConcessionItemDetail, with
    ''' three parameter columns (0 to 2).
    ''' </summary>
    Public Function GetConcessionItemDetail(ByVal CinemaId As String, ByVal ItemID As String, ByVal ClientID As String, ByRef Outcome As String) As DataSet

        Dim WorkSQLConn As String = ""
        Dim SqlParams(1, 2) As String
        Outcome = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                Outcome = "Could Not Retrieve Concession Item Detail: " & WorkSQLConn
                Return Nothing
            End If

            ' Populate parameters & run stored procedure
            SqlParams(0, 0) = "@Cinema_strID"
            SqlParams(1, 0) = CinemaId
            SqlParams(0, 1) = "@Item_strID"
            SqlParams(1, 1) = ItemID
            SqlParams(0, 2) = "@Client_strID"
            SqlParams(1, 2) = ClientID

            Return GetDataSet("spGetConcessionItemDetail", SqlParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetConcessionItemDetail", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Takes the same three parameters as GetConcessionItemDetail but runs spGetConcessionItem
    ''' instead.
    ''' </summary>
    Public Function GetConcessionItem(ByVal CinemaId As String, ByVal ItemID As String, ByVal ClientID As String, ByRef Outcome As String) As DataSet

        Dim WorkSQLConn As String = ""
        Dim SqlParams(1, 2) As String
        Outcome = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                Outcome = "Could Not Retrieve Concession Item Detail: " & WorkSQLConn
                Return Nothing
            End If

            ' Populate parameters & run stored procedure
            SqlParams(0, 0) = "@Cinema_strID"
            SqlParams(1, 0) = CinemaId
            SqlParams(0, 1) = "@Item_strID"
            SqlParams(1, 1) = ItemID
            SqlParams(0, 2) = "@Client_strID"
            SqlParams(1, 2) = ClientID

            Return GetDataSet("spGetConcessionItem", SqlParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetConcessionItem", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' A single parameter needs bounds (1, 0): two rows and one column.
    ''' </summary>
    Public Function GetDeliveryMethods(ByVal CinemaId As String, ByRef Outcome As String) As DataSet

        Dim WorkSQLConn As String = ""
        Dim SqlParams(1, 0) As String
        Outcome = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                Outcome = "Could Not Retrieve Delivery Methods: " & WorkSQLConn
                Return Nothing
            End If

            ' Populate parameters & run stored procedure
            SqlParams(0, 0) = "@Cinema_strID"
            SqlParams(1, 0) = CinemaId


            Return GetDataSet("spGetDeliveryMethods", SqlParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetDeliveryMethods", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Passes cinema, operator code and promotion code, plus the current time, so the procedure can
    ''' judge the promotion at the moment of the call.
    ''' </summary>
    Public Function GetPromotionDetails(ByVal CinemaId As String, ByVal CinOpCode As String, ByVal PromoCode As String, ByRef Outcome As String) As DataSet

        Dim WorkSQLConn As String = ""
        Dim SqlParams(1, 3) As String
        Outcome = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                Outcome = "Could Not Retrieve Promotion Details: " & WorkSQLConn
                Return Nothing
            End If

            ' Populate parameters & run stored procedure
            SqlParams(0, 0) = "@Cinema_strID"
            SqlParams(1, 0) = CinemaId
            SqlParams(0, 1) = "@CinOperator_strCode"
            SqlParams(1, 1) = CinOpCode
            SqlParams(0, 2) = "@PromotionH_strPromCode"
            SqlParams(1, 2) = PromoCode
            SqlParams(0, 3) = "@CurrentDateTime"
            ' Now is the server's local clock, read when this line runs and formatted by
            ' Utility.FormatDateStringSQL.
            SqlParams(1, 3) = Utility.FormatDateStringSQL(Now, True)

            Return GetDataSet("spGetPromotionDetails", SqlParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetPromotionDetails", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up media paths by film title, which is passed as given with no trimming or null
    ''' handling.
    ''' </summary>
    Public Function GetFilmMediaPaths(ByVal MovieName As String, ByRef Outcome As String) As DataSet

        Dim WorkSQLConn As String = ""
        Dim SqlParams(1, 0) As String
        Outcome = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                Outcome = "Could Not Retrieve Promotion Details: " & WorkSQLConn
                Return Nothing
            End If

            ' Populate parameters & run stored procedure
            SqlParams(0, 0) = "@Film_strTitle"
            SqlParams(1, 0) = MovieName

            Return GetDataSet("spGetFilmMediaPaths", SqlParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetFilmMediaPaths", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same single-parameter shape as GetDeliveryMethods, running spGetCinemaTicketDiscounts.
    ''' </summary>
    Public Function GetTicketDiscounts(ByVal CinemaId As String, ByRef Outcome As String) As DataSet

        Dim WorkSQLConn As String = ""
        Dim SqlParams(1, 0) As String
        Outcome = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                Outcome = "Could Not Retrieve Ticket Discounts: " & WorkSQLConn
                Return Nothing
            End If

            ' Populate parameters & run stored procedure
            SqlParams(0, 0) = "@Cinema_strID"
            SqlParams(1, 0) = CinemaId


            Return GetDataSet("spGetCinemaTicketDiscounts", SqlParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetTicketDiscounts", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    Public Function GetCinemaSiteGroups(ByRef Outcome As String) As DataSet

        ' Unlike the lookups above, WorkSQLConn starts as OUT_OK and Outcome is not reset on
        ' entry, so on success Outcome holds whatever GetDataSet writes.
        Dim WorkSQLConn As String = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                Outcome = String.Format("Could not retrieve Cinema Site Group list: {0}", WorkSQLConn)
                Return Nothing
            End If

            ' This GetDataSet overload takes no parameter array, because the procedure needs no
            ' inputs. Unlike the lookups above, this method does not call Dispose.
            Return GetDataSet("spGetCinemaSiteGroups", Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, String.Format("{0} {1}", CLASSNAME, "GetCinemaSiteGroups"), msConfigUtilAppName)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Delegates to the full overload with AllBookingsFromSessionDate set to False and no
    ''' transaction number.
    ''' </summary>
    Public Function GetBookings(ByVal BookingNumber As Integer?, ByVal BookingId As String, ByVal CinemaId As String, ByVal MovieName As String, ByVal FirstName As String, ByVal LastName As String, ByVal MemberId As String, ByVal Email As String, ByVal Phone As String, ByVal ClientClass As String, ByVal SessionDate As Date?, ByVal BookingDate As Date?, ByVal CardHash As String, ByVal CardToken As String, ByVal CardFirstSixDigits As String, ByVal CardLastFourDigits As String, ByRef Outcome As String) As DataSet

        Return GetBookings(BookingNumber, BookingId, CinemaId, MovieName, FirstName, LastName, MemberId, Email, Phone, ClientClass, SessionDate, BookingDate, CardHash, CardToken, CardFirstSixDigits, CardLastFourDigits, False, Outcome, Nothing)

    End Function

    Public Function GetBookings(ByVal BookingNumber As Integer?, ByVal BookingId As String, ByVal CinemaId As String, ByVal MovieName As String, ByVal FirstName As String, ByVal LastName As String, ByVal MemberId As String, ByVal Email As String, ByVal Phone As String, ByVal ClientClass As String, ByVal SessionDate As Date?, ByVal BookingDate As Date?, ByVal CardHash As String, ByVal CardToken As String, ByVal CardFirstSixDigits As String, ByVal CardLastFourDigits As String, ByVal AllBookingsFromSessionDate As Boolean, ByRef Outcome As String, ByVal transNumber As Integer?) As DataSet

        ' Bounds (1, 17) give 18 parameter columns, indexed 0 to 17, matching the assignments
        ' below.
        Dim SqlParams(1, 17) As String
        Dim WorkSQLConn As String = OUT_OK

        Try
            ' Initialize Connection
            If Not EstablishConnection(WorkSQLConn) Then
                Outcome = String.Format("Could not retrieve bookings: {0}", WorkSQLConn)
                Return Nothing
            End If

            ' Populate parameters & run stored procedure
            SqlParams(0, 0) = "@BookingId"
            ' Null or empty filter text is sent as Nothing rather than "". The same mapping
            ' applies to every optional text filter below, but CinemaId on the next lines is
            ' passed as given.
            SqlParams(1, 0) = If(String.IsNullOrEmpty(BookingId), Nothing, BookingId)
            SqlParams(0, 1) = "@CinemaId"
            SqlParams(1, 1) = CinemaId
            SqlParams(0, 2) = "@MovieName"
            SqlParams(1, 2) = If(String.IsNullOrEmpty(MovieName), Nothing, MovieName)
            SqlParams(0, 3) = "@FirstName"
            SqlParams(1, 3) = If(String.IsNullOrEmpty(FirstName), Nothing, FirstName)
            SqlParams(0, 4) = "@LastName"
            SqlParams(1, 4) = If(String.IsNullOrEmpty(LastName), Nothing, LastName)
            SqlParams(0, 5) = "@MemberId"
            SqlParams(1, 5) = If(String.IsNullOrEmpty(MemberId), Nothing, MemberId)
            SqlParams(0, 6) = "@Email"
            SqlParams(1, 6) = If(String.IsNullOrEmpty(Email), Nothing, Email)
            SqlParams(0, 7) = "@Phone"
            SqlParams(1, 7) = If(String.IsNullOrEmpty(Phone), Nothing, Phone)
            SqlParams(0, 8) = "@ClientClass"
            SqlParams(1, 8) = If(String.IsNullOrEmpty(ClientClass), Nothing, ClientClass)
            SqlParams(0, 9) = "@SessionDate"
            If Not SessionDate.HasValue Then
                SqlParams(1, 9) = Nothing
            Else
                ' The invariant culture keeps the month a three-letter English abbreviation
                ' whatever the server culture is, giving text such as "05 Mar … 19:30" with a
                ' four-digit year.
                SqlParams(1, 9) = SessionDate.Value.ToString("dd MMM yyyy HH:mm", _invariantCulture)
            End If
            SqlParams(0, 10) = "@BookingDate"
            If Not BookingDate.HasValue Then
                SqlParams(1, 10) = Nothing
            Else
                ' The booking date is sent as a day only, with no time part, unlike the session
                ' date.
                SqlParams(1, 10) = BookingDate.Value.ToString("dd MMM yyyy", _invariantCulture)
            End If
            SqlParams(0, 11) = "@CardHash"
            SqlParams(1, 11) = If(String.IsNullOrEmpty(CardHash), Nothing, CardHash)
            SqlParams(0, 12) = "@CardToken"
            SqlParams(1, 12) = If(String.IsNullOrEmpty(CardToken), Nothing, CardToken)
            SqlParams(0, 13) = "@CardFirstSixDigits"
            SqlParams(1, 13) = If(String.IsNullOrEmpty(CardFirstSixDigits), Nothing, CardFirstSixDigits)
            SqlParams(0, 14) = "@CardLastFourDigits"
            SqlParams(1, 14) = If(String.IsNullOrEmpty(CardLastFourDigits), Nothing, CardLastFourDigits)
            SqlParams(0, 15) = "@BookingNumber"
            If Not BookingNumber.HasValue Then
                SqlParams(1, 15) = Nothing
            Else
                ' CStr is applied only once HasValue is confirmed, so a booking number of 42 is
                ' sent as "42".
                SqlParams(1, 15) = CStr(BookingNumber)
            End If
            SqlParams(0, 16) = "@AllBookingsFromSessionDate"
            ' IIf returns Object, so CStr turns the chosen "1" or "0" into the string the
            ' parameter grid needs.
            SqlParams(1, 16) = CStr(IIf(AllBookingsFromSessionDate, "1", "0"))
            SqlParams(0, 17) = "@CalrevelTransNumber"
            If Not transNumber.HasValue Then
                SqlParams(1, 17) = Nothing
            Else
                SqlParams(1, 17) = CStr(transNumber)
            End If

            ' Outcome is not reset at the start of this method, so after a successful call its
            ' value comes from GetDataSet.
            Return GetDataSet("spGetBookings", SqlParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, String.Format("{0} {1}", CLASSNAME, "GetBookings"), msConfigUtilAppName)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Chooses between encrypting and decrypting card-number text through InvokeFunct, always
    ''' supplying the same fixed vector as the third argument.
    ''' </summary>
    Public Shared Function InvokeNum(ByVal string1 As String, ByVal string2 As String) As String

        If string1 = "SET_NUM" Then
            Return InvokeFunct("VISENCRYPT_NUM", string2, "<initialization-vector>")
        End If
        If string1 = "GET_NUM" Then
            Return InvokeFunct("VISDECRYPT_NUM", string2, "<initialization-vector>")
        End If
        ' A command other than the two exact strings above returns this fixed digit string instead
        ' of throwing.
        Return "4111111111111111"

    End Function

    ''' <summary>
    ''' Dispatches on the command string. The _JH pair uses the Unicode-text routines with EncKey as
    ''' first set, and the _NUM pair switches to the numeric key and the Base64 routines. string3 is
    ''' passed on as the initialization vector.
    ''' </summary>
    Public Shared Function InvokeFunct(ByVal string1 As String, ByVal string2 As String, ByVal string3 As String) As String

        Dim EncKey As String = "<encryption-key>"

        If string1 = "VISENCRYPT_JH" Then
            Return EncryptString(string2, EncKey, string3)
        End If
        If string1 = "VISDECRYPT_JH" Then
            Return DecryptString(string2, EncKey, string3)
        End If
        If string1 = "VISENCRYPT_NUM" Then
            ' The reassignment happens before the call, so only the _NUM branches use this key.
            EncKey = "<numeric-encryption-key>"
            Return EncryptStringNum(string2, EncKey, string3)
        End If
        If string1 = "VISDECRYPT_NUM" Then
            EncKey = "<numeric-encryption-key>"
            Return DecryptStringNum(string2, EncKey, string3)
        End If
        ' Any unmatched command returns the same fixed digit string as InvokeNum does.
        Return "4111111111111111"

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Triple DES encryption using the provider's default mode and padding. Input, key and vector
    ''' are all turned into bytes with UTF-16, and the ciphertext is read back as UTF-16 text rather
    ''' than Base64.
    ''' </summary>
    Private Shared Function EncryptString(ByVal strRegKeyValue As String, ByVal strEncKeyValue As String, ByVal strVector As String) As String

        Dim OutEncoding As UnicodeEncoding
        Dim InputBytes(), KeyBytes(), OutputBytes(), VectorBytes() As Byte
        Dim Provider As TripleDESCryptoServiceProvider
        Dim Transform As ICryptoTransform
        Dim CryptStream As CryptoStream
        Dim MemStream As MemoryStream
        Dim Result As String
        Dim TextEncoding As New UnicodeEncoding()

        InputBytes = TextEncoding.GetBytes(strRegKeyValue)
        ' UTF-16 gives two bytes per character, so a key must be 8 or 12 characters (16 or 24
        ' bytes) and the vector 4 characters (8 bytes), or CreateEncryptor throws.
        KeyBytes = TextEncoding.GetBytes(strEncKeyValue)
        VectorBytes = TextEncoding.GetBytes(strVector)
        MemStream = New MemoryStream()
        Provider = New TripleDESCryptoServiceProvider()
        Transform = Provider.CreateEncryptor(KeyBytes, VectorBytes)
        CryptStream = New CryptoStream(MemStream, Transform, CryptoStreamMode.Write)
        CryptStream.Write(InputBytes, 0, InputBytes.Length)
        ' FlushFinalBlock writes the padded last block. For example, a 5-character input is 10
        ' bytes, which is padded to 16 bytes of ciphertext.
        CryptStream.FlushFinalBlock()
        OutputBytes = MemStream.ToArray()
        OutEncoding = New UnicodeEncoding()
        ' The 16 ciphertext bytes from the example become 8 UTF-16 characters. DecryptString
        ' reverses this with the same encoding.
        Result = OutEncoding.GetString(OutputBytes)
        Return Result

    End Function

    ''' <summary>
    ''' Numeric variant: input digits are ASCII bytes, key and vector come from Base64, and the
    ''' result is Base64 text.
    ''' </summary>
    Private Shared Function EncryptStringNum(ByVal strRegKeyValue As String, ByVal strEncKeyValue As String, ByVal strVector As String) As String

        Dim AsciiEnc As New ASCIIEncoding()
        Dim InputBytes() As Byte = AsciiEnc.GetBytes(strRegKeyValue)
        Dim KeyBytes() As Byte = Convert.FromBase64String(strEncKeyValue)
        Dim OutputBytes() As Byte
        Dim VectorBytes() As Byte = Convert.FromBase64String(strVector)
        Dim Provider As TripleDESCryptoServiceProvider
        Dim Transform As ICryptoTransform
        Dim CryptStream As CryptoStream
        Dim MemStream As New MemoryStream()

        Provider = New TripleDESCryptoServiceProvider()
        ' Zero padding fills the last block with 0 bytes. A 10-digit input (10 bytes) is padded to
        ' 16, while a 16-digit input is already two full 8-byte blocks and gets no padding.
        Provider.Padding = PaddingMode.Zeros
        Transform = Provider.CreateEncryptor(KeyBytes, VectorBytes)
        CryptStream = New CryptoStream(MemStream, Transform, CryptoStreamMode.Write)
        CryptStream.Write(InputBytes, 0, InputBytes.Length)
        CryptStream.FlushFinalBlock()
        CryptStream.Close()
        OutputBytes = MemStream.ToArray()
        ' Either 16-byte ciphertext from the example becomes 24 Base64 characters.
        Dim Result As String = Convert.ToBase64String(OutputBytes)
        Return Result

    End Function

    ''' <summary>
    ''' Reverses EncryptString with the same UTF-16 conversions and default padding.
    ''' </summary>
    Private Shared Function DecryptString(ByVal strRegKeyValue As String, ByVal strEncKeyValue As String, ByVal strVector As String) As String

        Dim Result As String

        Try
            Dim InputBytes(), KeyBytes(), OutputBytes(), VectorBytes() As Byte
            Dim Provider As TripleDESCryptoServiceProvider
            Dim Transform As ICryptoTransform
            Dim CryptStream As CryptoStream
            Dim MemStream As MemoryStream
            Dim TextEncoding As New UnicodeEncoding()

            InputBytes = TextEncoding.GetBytes(strRegKeyValue)
            KeyBytes = TextEncoding.GetBytes(strEncKeyValue)
            VectorBytes = TextEncoding.GetBytes(strVector)
            MemStream = New MemoryStream()
            Provider = New TripleDESCryptoServiceProvider()
            Transform = Provider.CreateDecryptor(KeyBytes, VectorBytes)
            CryptStream = New CryptoStream(MemStream, Transform, CryptoStreamMode.Write)
            CryptStream.Write(InputBytes, 0, InputBytes.Length)
            CryptStream.FlushFinalBlock()
            OutputBytes = MemStream.ToArray()
            Result = TextEncoding.GetString(OutputBytes)
        Catch ex As Exception
            ' Any failure, such as a wrong key or input that is not ciphertext, returns the input
            ' unchanged rather than throwing.
            Result = strRegKeyValue
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Reverses EncryptStringNum. There is no Try here, so bad Base64 or wrong key sizes propagate
    ''' to the caller as exceptions.
    ''' </summary>
    Private Shared Function DecryptStringNum(ByVal strRegKeyValue As String, ByVal strEncKeyValue As String, ByVal strVector As String) As String

        Dim AsciiEnc As ASCIIEncoding
        Dim InputBytes() As Byte = Convert.FromBase64String(strRegKeyValue)
        Dim KeyBytes() As Byte = Convert.FromBase64String(strEncKeyValue)
        Dim OutputBytes() As Byte
        Dim VectorBytes() As Byte = Convert.FromBase64String(strVector)
        Dim Provider As TripleDESCryptoServiceProvider
        Dim Transform As ICryptoTransform
        Dim CryptStream As CryptoStream
        Dim MemStream As New MemoryStream()

        Provider = New TripleDESCryptoServiceProvider()
        Provider.Padding = PaddingMode.Zeros
        Transform = Provider.CreateDecryptor(KeyBytes, VectorBytes)
        CryptStream = New CryptoStream(MemStream, Transform, CryptoStreamMode.Write)
        CryptStream.Write(InputBytes, 0, InputBytes.Length)
        CryptStream.FlushFinalBlock()
        CryptStream.Close()
        OutputBytes = MemStream.ToArray()
        Dim Result As String = ""
        AsciiEnc = New ASCIIEncoding()

        ' Every zero byte is dropped, which removes the zero padding. A 10-digit value decrypted
        ' to 16 bytes comes back as its 10 digits, one ASCII character at a time.
        For Index As Integer = 0 To OutputBytes.Length - 1
            If OutputBytes(Index) <> 0 Then
                Result &= AsciiEnc.GetString(OutputBytes, Index, 1)
            End If
        Next

        Return Result

    End Function

    ''' <summary>
    ''' Parses config text whose first character is the delimiter and whose remainder is key=value
    ''' pairs, each ending with that delimiter. Keys and values go into OutData. Returns False for
    ''' input shorter than 2 characters or on any exception, which is logged.
    ''' </summary>
    Private Function ParseConfigOutput(ByVal InData As String, ByRef OutData As Hashtable) As Boolean

        Try
            ' OutData is replaced before any check, so callers get an empty table rather than
            ' Nothing even when parsing fails.
            OutData = New Hashtable()
            If Len(InData) < 2 Then
                Return False
            End If

            ' For example, "|S=srv|D=db|" gives "|" as the delimiter and "S=srv|D=db|" as the text
            ' to walk.
            Dim Delimiter As String = Left(InData, 1)
            Dim EqualsPos, DelimPos As Long
            Dim KeyName, KeyValue As String
            Dim Remaining As String = Mid(InData, 2)

            DelimPos = InStr(1, Remaining, Delimiter)
            EqualsPos = InStr(1, Remaining, "=")
            Do
                If EqualsPos > 0 Then
                    ' Worked pass for "S=srv|D=db|": EqualsPos 2 and DelimPos 6 give key Mid(1,1)
                    ' = "S" and value Mid(3, 6-2-1 = 3) = "srv".
                    KeyName = Mid(Remaining, 1, CInt(EqualsPos - 1))
                    ' The value length is DelimPos - EqualsPos - 1. If the text does not end with
                    ' the delimiter, DelimPos is 0 and the length goes negative, so Mid throws and
                    ' the method returns False.
                    KeyValue = Mid(Remaining, CInt(EqualsPos + 1), CInt(DelimPos - EqualsPos - 1))
                    ' Only the first occurrence of a key is kept, and the Hashtable's default
                    ' comparer treats key case as significant.
                    If Not OutData.ContainsKey(KeyName) Then
                        OutData.Add(KeyName, KeyValue)
                    End If
                End If
                ' Cutting after the delimiter leaves "D=db|", which parses to "D" = "db". The
                ' remainder is then "", DelimPos becomes 0 and the loop ends.
                Remaining = Mid(Remaining, CInt(DelimPos + 1))
                DelimPos = InStr(1, Remaining, Delimiter)
                EqualsPos = InStr(1, Remaining, "=")
            Loop While DelimPos > 0

            Return True

        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message, "ParseConfigOutput", msConfigUtilAppName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a SQL connection string from the application's config output and keeps it in msCNN.
    ''' Failures are logged and return "".
    ''' </summary>
    Private Function GetCnn() As String

        Dim ConfigValues As Hashtable = Nothing
        Dim Handled As Boolean

        ' The cache is checked only for non-empty text, so an empty result is never reused and the
        ' config is read again on the next call.
        If msCNN <> "" Then
            Return msCNN
        End If

        Dim ConfigArgs(1) As String

        Try
            ConfigArgs(0) = "ReadConfig"
            ConfigArgs(1) = msConfigUtilAppName
            ' Config.Invoke is given a command and the application name and returns delimited
            ' key=value text for ParseConfigOutput.
            Dim ConfigOutput As String = Calrevel.Common.Config.Invoke(ConfigArgs)

            If ConfigOutput <> "" Then
                ' The Boolean result is ignored, but ConfigValues is still a table, because
                ' ParseConfigOutput creates it first, so the Contains checks below work.
                ParseConfigOutput(ConfigOutput, ConfigValues)
                ConfigOutput = ""
                If ConfigValues.Contains("S") Then
                    ' Only keys S, D, U and P are used, each adding one segment in that order. For
                    ' example, S=srv and D=db give "data source=srv;database=db;".
                    ConfigOutput = "data source=" & ConfigValues("S") & ";"
                End If
                If ConfigValues.Contains("D") Then
                    ConfigOutput = ConfigOutput & ("database=" & ConfigValues("D") & ";")
                End If
                If ConfigValues.Contains("U") Then
                    ConfigOutput = ConfigOutput & ("user id=" & ConfigValues("U") & ";")
                End If
                If ConfigValues.Contains("P") Then
                    ConfigOutput = ConfigOutput & ("password=" & ConfigValues("P") & ";")
                End If
                ' Even partial output is cached, such as a server with no database. Output with
                ' none of the four keys caches "", which the check above does not treat as a
                ' cached value.
                msCNN = ConfigOutput
                Return ConfigOutput
            End If

            Utility.ErrorMgr(0, "Could Not Read CalrevelWebClient Configuration File", "DataServices.GetCnn", msConfigUtilAppName)
            Return ""

        Catch ex As System.Data.SqlClient.SqlException
            ' A SqlException goes to HandleDataException instead of the general logger, and the
            ' method still returns "".
            HandleDataException(ex, "GetCnn", Handled, "GetCnn")
            Return ""
        Catch ex As Exception
            ' Err.Number is the VB error number that the runtime sets when the exception is
            ' caught.
            Utility.ErrorMgr(Err.Number, ex.Message, "GetCnn", msConfigUtilAppName)
            Return ""
        Finally
        End Try

    End Function

#End Region

End Class
