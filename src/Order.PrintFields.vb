' Seeds a print object with default values for the fields of one receipt stage, chosen by a stage
' code. "H" and "F" get the header and footer fields, "P" and "PD" get the payment summary fields,
' and "T" and "C" get the per-line detail fields. The object is typed Object, so every AddData
' call is late-bound and resolved only at run time.
Imports System.Data.Common

Imports visCommon


Partial Public Class Order
  Implements IDisposable

#Region "private functions and their properties"

  ''' <summary>
  ''' Each Case adds only its own field set. A stage code not listed, such as "X", matches no Case
  ''' and leaves the object untouched.
  ''' </summary>
  Private Sub LoadEmptyPrintFields(ByRef objMadPrint As Object, ByVal Stage As String)

    With objMadPrint
      Select Case Stage
        Case "H", "F"
          'Receipt Header, Receipt Footer should consist only header and footer fields and that's it
          .AddData("TEXT", "")
          ' OFFLINEFLAG is one of the few header fields seeded with a non-blank value ("Y"), so a
          ' caller that never sets it still prints the flag as set.
          .AddData("OFFLINEFLAG", "Y")
          .AddData("TITLE", "")
          .AddData("GSTTEXT", "")
          .AddData("CURRENCYSYMBOL", "")
          .AddData("TICKETTEXT", "")
          .AddData("ROUNDINGTEXT", "")
          .AddData("ROUNDINGVALUE", "")

          .AddData("BALANCETEXT", "")
          ' Totals and counts such as this one are seeded with the integer 0, while their matching
          ' caption fields get an empty string. Each field's default type therefore depends on its
          ' role.
          .AddData("BALANCETOTALCASH2", 0)
          .AddData("CASHADVTEXT", "")
          .AddData("CASHADVTOTAL", 0)
          .AddData("TOTALEXCLTAXTEXT", "")
          .AddData("TOTALTAXTEXT", "")
          .AddData("TOTALPRICETEXT", "")
          .AddData("CHANGETEXT", "")
          .AddData("CHANGEVALUE", 0)
          .AddData("MESSAGE1", "")
          .AddData("MESSAGE2", "")
          .AddData("MESSAGE3", "")
          .AddData("MESSAGE4", "")
          .AddData("MESSAGE5", "")

          .AddData("MESSAGE6", "")
          .AddData("RECEIPTNUMBER", "")
          .AddData("WORKSTATIONMSG", "")

          .AddData("REFUNDTEXT", "")
          .AddData("ITEMTEXT", "")
          .AddData("QTYTEXT", "")
          .AddData("UNITTEXT", "")
          .AddData("PRICETEXT", "")
          .AddData("TAXTEXT", "")
          .AddData("TOTALTEXT", "")
          .AddData("NETTEXT", "")

          .AddData("PAYTEXT1", "")
          ' PAYVALUE1 to PAYVALUE4 are seeded as empty strings, not 0, even though they hold
          ' amounts. A blank payment slot then prints nothing rather than a zero.
          .AddData("PAYVALUE1", "")
          .AddData("PAYTEXT2", "")
          .AddData("PAYVALUE2", "")
          .AddData("PAYTEXT3", "")
          .AddData("PAYVALUE3", "")
          .AddData("PAYTEXT4", "")
          .AddData("PAYVALUE4", "")

          .AddData("USERID", "")
          .AddData("OPERATOR", "")

          .AddData("USERFIRSTNAME", "")
          ' USERINITIAL and USERLASTNAME default to a single space, unlike USERFIRSTNAME, which
          ' defaults to an empty string.
          .AddData("USERINITIAL", " ")
          .AddData("USERLASTNAME", " ")

          .AddData("TRANSACTIONNUMBER", "")
          .AddData("TRANSACTIONIDENTIFIER", "")
          .AddData("SEQUENCENUMBER", "")
          ' USEREGISTRATION defaults to "N", matching the Y/N style of OFFLINEFLAG.
          .AddData("USEREGISTRATION", "N")


          .AddData("TOTALTAX", 0)
          .AddData("TOTALEXCLUDETAX", 0)
          .AddData("SUBTOTAL", 0)
          .AddData("TOTALTAXEXCLUDED", 0)
          .AddData("STATUS", "")

          .AddData("GSTCODE", "")
          .AddData("WORKSTATION", "")
          .AddData("CLIENTID", "")
          .AddData("CINEMA", "")
          .AddData("CINEMAALT", "")
          .AddData("CINEMAADDRESS1", "")
          .AddData("CINEMAADDRESS2", "")
          .AddData("CINEMAADDRESS3", "")
          .AddData("CINEMAADDRESS4", "")

          .AddData("CINEMAADDRESSALT1", "")
          .AddData("CINEMAADDRESSALT2", "")
          .AddData("CINEMAADDRESSALT3", "")
          .AddData("CINEMAADDRESSALT4", "")
          .AddData("MEMBERNAME", "")
          .AddData("MEMBERSHIPID", "")
          .AddData("CURRENTPOINTS", "")
          .AddData("POINTSUSED", 0)
          .AddData("TICKETTOTAL", 0)
          .AddData("CBARTOTAL", 0)

          .AddData("DATE", "")
          .AddData("BALANCETOTAL", 0)
          .AddData("BOOKINGSOURCE", "")
          .AddData("BOOKINGNUMBER", "")
          .AddData("CINEMABRANCHNO", "")

          .AddData("BUSINESSPARTNER", "")

        ' The PAYTEXTn and PAYVALUEn names added here are the same ones the header/footer case
        ' adds. Either stage family therefore exposes the same four payment slots.
        Case "P", "PD"
          'Payment, Payment Details should consist only Summary  fields and that's it
          .AddData("PAYMENTTEXT", "")
          .AddData("PAYMENTTEXTALT", "")
          .AddData("PAYMENTVALUE", "")
          .AddData("PAYMENTPOINTSCOST", "")

          .AddData("PAYTEXT1", "")
          .AddData("PAYVALUE1", "")
          .AddData("PAYTEXT2", "")
          .AddData("PAYVALUE2", "")
          .AddData("PAYTEXT3", "")
          .AddData("PAYVALUE3", "")
          .AddData("PAYTEXT4", "")
          .AddData("PAYVALUE4", "")

        Case "T", "C"
          'Ticket/CBar should consist only detail fields and that's it
          .AddData("DETAILTYPE", "C")
          .AddData("FILMTITLEFULL", "")
          .AddData("FILMTITLEFULLALT", "")
          .AddData("FILMTITLESHORT", "")
          .AddData("FILMTITLESHORTALT", "")
          .AddData("SESSIONSTARTFULL", "")
          .AddData("SESSIONSTARTSHORT", "")
          .AddData("SESSIONDATE", "")
          .AddData("SESSIONTIME", "")
          .AddData("SESSIONDAYOFWEEK", "")
          .AddData("SESSIONEND", "")
          .AddData("SCREENNO", "")
          .AddData("SCREENNAME", "")
          .AddData("FILMCENSOR", "")
          .AddData("FILMCONTENT", "")
          .AddData("SEATSUMMARY", "")

          .AddData("SESSIONID", "")
          .AddData("PREVSESSIONID", "")
          .AddData("ITEM", "")
          .AddData("ITEMALT", "")
          ' Detail amounts such as ITEMTOTAL, TAX, QTY and the prices are seeded as empty strings,
          ' unlike the numeric 0 defaults used for header totals.
          .AddData("ITEMTOTAL", "")
          .AddData("TAX", "")
          .AddData("QTY", "")
          .AddData("UNITPRICE", "")
          .AddData("UNITTAX", "")
          .AddData("NETUNITPRICE", "")
          .AddData("NETLINEPRICE", "")
          .AddData("POINTSCOST", "")


      End Select
    End With
  End Sub
#End Region
End Class
