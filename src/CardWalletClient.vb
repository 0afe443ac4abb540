''' <summary>
''' Stores and reads cards in a wallet through the DataServices passed to the constructor, filing
''' each card under a uid derived from a caller's unique key rather than under the key itself.
''' AddCard and GetCards both derive that uid with GenerateUid, so a card can be read back only with
''' the same key and storage type used to save it. GetCardByAccessToken and GetCardToken look up one
''' card by its access token instead. RemoveCard and UpdateWalletCardLastUsedDate pass the access
''' token on to the data layer.
''' </summary>
Public Class CardWalletClient
    ''' <summary>
    ''' Keeps a loyalty uid distinct from the unprefixed uid built from the same key under another
    ''' storage type.
    ''' </summary>
    Private Const LOYALTY_UID_PREFIX As String = "VL:"
    Private _data As DataServices

    Public Sub New(data As DataServices)
        _data = data
    End Sub


    Public Function AddCard(uniqueKey As String, uidStorageType As UidStorageType, cardNumber As String, cardExpiry As String, cardToken As String) As Boolean
        If String.IsNullOrEmpty(uniqueKey) Then
            Throw New ArgumentException("CALREVEL: A unique key must be provided to add a card to a wallet.")
        End If

        ' The number is masked before it reaches SaveCardToWallet, so the data layer receives the
        ' masked form alongside the separate card token.
        Dim maskedCardNumber As String = Utility.MaskCreditCardData(cardNumber)
        Dim uid As String = Me.GenerateUid(uniqueKey, uidStorageType)

        Return _data.SaveCardToWallet(uid, maskedCardNumber, cardExpiry, cardToken)
    End Function


    Public Overridable Function GetCards(uniqueKey As String, uidStorageType As UidStorageType) As List(Of WalletCard)
        If String.IsNullOrEmpty(uniqueKey) Then
            Throw New ArgumentException("CALREVEL: A unique key must be provided to retrieve cards from a wallet.")
        End If

        Dim cardList As New List(Of WalletCard)
        Dim ds As DataSet
        Dim uid As String = Me.GenerateUid(uniqueKey, uidStorageType)

        ds = _data.GetWalletCards(uid)

        ' A missing or empty result gives an empty list rather than Nothing, so callers can loop
        ' over the result without a null check.
        If Not DataServices.HasRows(ds) Then
            Return cardList
        End If

        Dim card As WalletCard
        Dim cardToken As String
        For Each dr As DataRow In ds.Tables(0).Rows

            card = New WalletCard

            cardToken = dr("CardWallet_strCard64").ToString()
            ' A stored value shorter than four characters throws, which aborts the whole list
            ' rather than skipping that one card.
            If cardToken.Length < 4 Then
                Throw New ApplicationException("CALREVEL: Card number retrieved invalid: " & cardToken)
            End If

            card.MaskedCardNumber = Utility.MaskCreditCardDataForCardToken(cardToken, "."c)
            card.CardExpiry = dr("CardWallet_strCardExpiry").ToString()
            card.AccessToken = dr("CardWallet_strAccessToken").ToString()

            cardList.Add(card)
        Next

        Return cardList
    End Function

    Public Function GetCardByAccessToken(accessToken As String) As WalletCard
        If String.IsNullOrEmpty(accessToken) Then
            Throw New ArgumentException("CALREVEL: An access token must be provided to retrieve a card from the wallet.")
        End If

        Dim card As New WalletCard
        Dim ds As DataSet = _data.GetWalletCardToken(accessToken)

        ' An unknown access token raises WalletAccessTokenInvalid instead of returning an empty
        ' card.
        If Not DataServices.HasRows(ds) Then
            Throw New WalletAccessTokenInvalid
        End If

        card.AccessToken = accessToken
        ' Only the first row is read, and the stored values are copied as they are, with no
        ' masking call.
        card.MaskedCardNumber = ds.Tables(0).Rows(0)("CardWallet_strCard64").ToString
        card.CardExpiry = ds.Tables(0).Rows(0)("CardWallet_strCardExpiry").ToString

        Return card
    End Function

    Public Function GetCardToken(accessToken As String) As CardWalletData
        If String.IsNullOrEmpty(accessToken) Then
            Throw New ArgumentException("CALREVEL: An access token must be provided to retrieve a card from the wallet.")
        End If

        Dim card As New CardWalletData
        Dim ds As DataSet = _data.GetWalletCardToken(accessToken)

        If Not DataServices.HasRows(ds) Then
            Throw New WalletAccessTokenInvalid
        End If

        ' Unlike GetCardByAccessToken, this returns the stored payment token along with the card
        ' number and expiry.
        card.CardPaymentToken = ds.Tables(0).Rows(0)("CardWallet_strCardToken").ToString
        card.CardNumber = ds.Tables(0).Rows(0)("CardWallet_strCard64").ToString
        card.CardExpiry = ds.Tables(0).Rows(0)("CardWallet_strCardExpiry").ToString

        Return card
    End Function


    Public Function RemoveCard(accessToken As String, Optional loyaltyMemberId As String = Nothing) As Boolean
        Dim uid As String = Nothing
        ' Without a loyalty member id, uid stays Nothing and is passed to the data layer that way.
        If Not String.IsNullOrEmpty(loyaltyMemberId) Then
            uid = Me.GenerateUid(loyaltyMemberId, UidStorageType.LoyaltyUserId)
        End If
        Return _data.RemoveCardFromWallet(accessToken, uid)
    End Function

    Public Function UpdateWalletCardLastUsedDate(accessToken As String) As Boolean
        Return _data.UpdateWalletCardLastUsedDate(accessToken)
    End Function

    Private Function ComputeHash(input As String) As String
        Dim hashvalue As Byte()
        Dim hash As New System.Security.Cryptography.SHA256Managed()

        ' The input is hashed with SHA-256, and the 32 digest bytes are turned back into a string
        ' with the system default encoding.
        hashvalue = hash.ComputeHash(System.Text.Encoding.[Default].GetBytes(input))

        Return System.Text.Encoding.[Default].GetString(hashvalue)
    End Function

    Private Function GenerateUid(uniqueKey As String, uidStorageType As UidStorageType) As String
        Dim uidPrefix As String = String.Empty

        ' Only LoyaltyUserId adds a prefix, giving "VL:" followed by the hash; every other storage
        ' type uses the bare hash.
        Select Case uidStorageType
            Case UidStorageType.LoyaltyUserId
                uidPrefix = LOYALTY_UID_PREFIX
        End Select

        Return uidPrefix & Me.ComputeHash(uniqueKey)
    End Function
End Class

<Serializable>
Public Class WalletCard
    Public Property AccessToken As String
    Public Property MaskedCardNumber As String
    Public Property CardExpiry As String
    Public ReadOnly Property CardExpiryDate As DateTime
        Get

            ' CardExpiry must be exactly eight digits in year, month, day order; any other form
            ' makes ParseExact throw a FormatException when this property is read.
            Return DateTime.ParseExact(Me.CardExpiry, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property
End Class

Public Class CardWalletData
    Public Property CardPaymentToken As String
    Public Property CardNumber As String
    Public Property CardExpiry As String
End Class
