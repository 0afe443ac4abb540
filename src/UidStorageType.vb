''' <summary>
''' What the unique key of a card wallet entry is; CardWalletClient prefixes the uid by it.
''' </summary>
Public Enum UidStorageType
    LoyaltyUserId
End Enum
