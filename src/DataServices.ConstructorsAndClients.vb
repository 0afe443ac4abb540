' Supplies the constructors, lookup and write methods for clients, members, products, print data
' and configuration, plus helpers that render values as SQL literals. Each public data method
' opens a connection with EstablishConnection and passes a literal SQL string (built with SQLStr)
' or a two-row parameter array to GetDataSet, or a prepared SqlCommand to ExecuteCmd. Status goes
' back through a ByRef outcome string, and exceptions are logged through ErrorMgr under
' msConfigUtilAppName. Every public data method except GetConfigSettingList calls Dispose in its
' Finally block, so an instance is disposed after each such call.
#Region "Imports"

Imports System.Threading.Thread
Imports System.Text
Imports Calrevel.Connect.WebClient.Infrastructure

Imports System.Data.SqlClient
Imports Calrevel.Connect.WebClient.Constants
Imports System.Web.Caching
Imports Connect.Common
Imports System.Globalization
Imports System.Xml.Serialization
Imports System.IO
Imports Calrevel.VSS.Server.Proxy
Imports Calrevel.SalesServer.Client.Seating
Imports visVSSSoap
Imports visVSSDataContract
Imports Calrevel.Connect.WebClient.Classes

#End Region

Partial Public NotInheritable Class DataServices
    Implements IDisposable

#Region "Declarations Section"

#Region "Data Layer Constants"

#End Region

#Region "Data Layer Declarations"
    ''' <summary>
    ''' Created along with each instance; no constructor here sets its connection string, they only
    ''' fill msCNN.
    ''' </summary>
    Private moCnn As New SqlConnection
    ''' <summary>
    ''' Stays empty unless constructor 4 (also reached through constructor 3) gets a non-empty
    ''' connection string.
    ''' </summary>
    Private msCNN As String = ""
    ''' <summary>
    ''' Set only by constructor 4, and only when UserID is non-empty.
    ''' </summary>
    Private msCurrentUserID As String = ""
    Private msTransIDTemp As String = ""
    ''' <summary>
    ''' Application name passed to every ErrorMgr call; each constructor sets it, defaulting to
    ''' "CalrevelWebClient".
    ''' </summary>
    Private msConfigUtilAppName As String = ""
    Private ReadOnly _invariantCulture As Object = CultureInfo.InvariantCulture
    ''' <summary>
    ''' An instance field, so each DataServices object gets its own DataSet cache.
    ''' </summary>
    Private ReadOnly _dataSetCache As Global.Calrevel.Web.Caching.ICache(Of DataSet) = New Global.Calrevel.Web.Caching.MemoryCache(Of DataSet)()
#End Region

#Region "Outcome Constants"
#End Region

#End Region

#Region "Methods"

#Region "Constructors"
#Region "Constructor 1"
    Public Sub New()
        'Return DataServices objects based on whatever the CreatConnection wants to give it. (Get data connection from WebConfig file)

        msConfigUtilAppName = "CalrevelWebClient"

    End Sub

#End Region
#Region "Constructor 2"
    'This one takes in an optional Application Id
    Public Sub New(ByVal AppId As String)
        ' A Nothing or empty AppId falls back to "CalrevelWebClient". This name is passed as the
        ' application to every ErrorMgr call.
        msConfigUtilAppName = If(String.IsNullOrEmpty(AppId), "CalrevelWebClient", AppId)
    End Sub
#End Region
#Region "Constructor 3"
    ' Standard constructor for non-MW entry points
    Public Sub New(ByVal AppId As String, ByVal ConnectionString As String)
        ' Empty user and transaction ids make constructor 4 keep the defaults for those fields.
        Me.New(AppId, ConnectionString, "", "")
    End Sub
#End Region
#Region "Constructor 4"
    ' Constructor for callers using Middleware
    Public Sub New(ByVal AppId As String, ByVal ConnectionString As String, ByVal UserID As String, ByVal TransIDTemp As String)
        ' A Nothing or empty AppId falls back to the same default name as the parameterless
        ' constructor.
        msConfigUtilAppName = If(String.IsNullOrEmpty(AppId), "CalrevelWebClient", AppId)

        ' Each value is copied only when non-empty, so Nothing arguments leave the fields as ""
        ' instead of Nothing.
        If Not String.IsNullOrEmpty(ConnectionString) Then
            msCNN = ConnectionString
        End If
        If Not String.IsNullOrEmpty(UserID) Then
            msCurrentUserID = UserID
        End If
        If Not String.IsNullOrEmpty(TransIDTemp) Then
            msTransIDTemp = TransIDTemp
        End If
    End Sub
#End Region
#End Region

#Region "Public Functions and Subs"

#Region "Functional"
#Region "GetProductInfo"


    ''' <summary>
    ''' Looks up one product by code with a literal query, not a stored procedure. Outcome is reset
    ''' to OUT_OK first, so any value left over from an earlier call is cleared.
    ''' </summary>
    Public Function GetProductInfo(ProductCode As String, ByRef Outcome As String) As DataSet
        Dim ErrorString As String = ""

        'Initialize outcome on public (inbound) methods
        Outcome = OUT_OK
        Try
            '-----Must establish connection to the database
            If Not EstablishConnection(ErrorString) Then
                Outcome = "Could Not Retrieve Client List: " & ErrorString
                Return Nothing
            End If

            ' The code is uppercased before quoting, so "abc" becomes the literal N'ABC'. A
            ' Nothing ProductCode throws here, and the Catch turns that into Outcome.
            Return GetDataSet("select * from dbo.tblProduct where Product_strCode = " & SQLStr(ProductCode.ToUpper()), Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(0, ex.Message, "DataServices.GetProductInfo", msConfigUtilAppName)
            Return Nothing
        Finally
            ' Runs on every exit path, including the early return after a failed connection.
            Me.Dispose()
        End Try
    End Function

#End Region

#Region "GetPrintStream"

    ''' <summary>
    ''' Unlike the other lookups, Outcome is not reset to OUT_OK here, so it keeps the caller's
    ''' value until GetDataSet or an error assigns it.
    ''' </summary>
    Public Function GetPrintStream(ByVal UserId As String, ByVal PrintDocType As String, ByRef Outcome As String) As DataSet

        Dim ErrorString As String = ""
        ' Parameter layout shared by the stored-procedure calls: row 0 holds names, row 1 holds
        ' values, and there is one column per parameter.
        Dim ParamNames(1, 1) As String

        Try
            '-----Must establish connection to the database
            If Not EstablishConnection(ErrorString) Then
                Outcome = "Could Not Retrieve Movie Info: " & ErrorString
                Return Nothing
            End If
            '-----Setup Parameters
            ParamNames(0, 0) = "@Order_strUserId"
            ParamNames(1, 0) = UserId
            ParamNames(0, 1) = "@OrderP_strPrintDocType"
            ParamNames(1, 1) = PrintDocType
            '-----Now Call the SP
            Return GetDataSet("spGetOrderPrint", ParamNames, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(0, ex.Message, "DataServices.GetPrintStream", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

#End Region

#Region "GetClientList"

    ''' <summary>
    ''' CreateClient also uses this lookup to test whether a client id already exists before
    ''' inserting.
    ''' </summary>
    Public Function GetClientList(ByVal Client_strId As String, ByVal Client_strDescription As String, ByRef Outcome As String) As DataSet

        Dim ErrorString As String = ""
        Dim ParamNames(1, 1) As String

        'Initialize outcome on public (inbound) methods
        Outcome = OUT_OK
        Try
            '-----Must establish connection to the database
            If Not EstablishConnection(ErrorString) Then
                Outcome = "Could Not Retrieve Client List: " & ErrorString
                Return Nothing
            End If
            '-----Setup Parameters
            ParamNames(0, 0) = "@CLIENT_STRID"
            ParamNames(1, 0) = Client_strId
            ParamNames(0, 1) = "@CLIENT_STRDESCRIPTION"
            ParamNames(1, 1) = Client_strDescription
            '-----Now Call the SP
            Return GetDataSet("spGetWorkstation", ParamNames, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(0, ex.Message, "DataServices.GetClientList", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

#End Region

#Region "GetConfig"

    ''' <summary>
    ''' Returns Configure_strName/Configure_strValue rows whose names match any entry in names,
    ''' ignoring case. names must not be Nothing: the Length check runs outside the Try, so that
    ''' exception would reach the caller.
    ''' </summary>
    Public Function GetConfigSettingList(names As String(), ByRef outcome As String) As DataSet

        ' handle edge case: querying for no config settings returns nothing
        If (names.Length = 0) Then
            ' An empty array returns Nothing before outcome is set, so outcome keeps whatever the
            ' caller passed in.
            Return Nothing
        End If

        ' ensure certain outcome (values assigned from other calls may persist)
        outcome = OUT_OK
        ' prepare native collection object for compound queries
        Dim sqlcmd As StringBuilder = New StringBuilder()
        Try
            ' establish connection to the database
            If (Not EstablishConnection(outcome)) Then
                ErrorMgr(0, "Failed to Connect to DB. " & outcome, "DataServices.GetConfigSetting", msConfigUtilAppName)
                Return Nothing
            End If

            ' enclose all searchable values in quotes and cast to uppercase
            For i As Integer = 0 To names.Length - 1 Step 1
                ' Overwrites the caller's array in place: "Tax" becomes N'TAX' and "O'Brien"
                ' becomes N'O''BRIEN'.
                names(i) = SQLStr(names(i)).ToUpper()
            Next

            ' generate compound query, reduce query overhead
            sqlcmd.AppendLine("SELECT Configure_strName, Configure_strValue")
            sqlcmd.AppendLine("FROM dbo.tblConfigure")
            ' With those two names the clause reads WHERE UPPER(Configure_strName) in (N'TAX',
            ' N'O''BRIEN'), so one query fetches every requested setting.
            sqlcmd.AppendFormat("WHERE UPPER(Configure_strName) in ({0})", String.Join(", ", names))

            ' pass compound query to get function and retrieve the desired result set
            Return GetDataSet(sqlcmd.ToString(), outcome)

        Catch ex As Exception
            outcome = ex.Message
            ErrorMgr(0, ex.Message, "DataServices.GetConfigSetting", msConfigUtilAppName)
            Return Nothing
        End Try
    End Function

#End Region

#Region "CreateClient"

    ''' <summary>
    ''' Passes salesChannel twice, so the client class is the same as the sales channel.
    ''' </summary>
    Public Function CreateClient(ByVal clientId As String, ByVal workstationCode As String, ByVal description As String, ByVal salesChannel As String, ByRef outcome As String) As CreateMbr
        Return CreateClient(clientId, workstationCode, description, salesChannel, salesChannel, outcome)
    End Function

    Public Function CreateClient(ByVal clientId As String, ByVal workstationCode As String, ByVal description As String, ByVal salesChannel As String, ByVal clientClass As String, ByRef outcome As String) As CreateMbr
        Dim ErrorString As String = ""
        Dim ds As DataSet = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim rowCount As Integer
        Dim mbrQuery As String
        Dim param As Integer

        outcome = OUT_OK
        Try
            ' Returns FAIL with outcome still OUT_OK, so callers must check the return value, not
            ' only outcome.
            If String.IsNullOrEmpty(workstationCode) Then
                Return CreateMbr.FAIL
            End If

            '-----Must establish connection to the database
            If Not EstablishConnection(ErrorString) Then
                outcome = "Could Not Create Client: " & ErrorString
                Return CreateMbr.FAIL
            End If

            ' GetClientList resets ErrorString to OUT_OK on entry, so the test below sees only
            ' this lookup's status.
            ds = GetClientList(clientId, String.Empty, ErrorString)
            ' Or evaluates both sides, which is harmless here because neither side has side
            ' effects.
            If (ds Is Nothing Or ErrorString <> OUT_OK) Then
                outcome = "Could Not Get Client List: " & ErrorString
                Return CreateMbr.FAIL
            End If
            ' Any row for this client id means the insert is skipped.
            If ds.Tables(0).Rows.Count > 0 Then
                Return CreateMbr.ALREADY_EXISTS
            End If

            '-----Must establish connection to the database
            If Not EstablishConnection(ErrorString) Then
                outcome = "Could Not Create Client: " & ErrorString
                Return CreateMbr.FAIL
            End If

            mbrQuery = "spCreateClient"
            cmd = New SqlCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = mbrQuery
            With cmd.Parameters
                ' @RowCount starts at 0 and is InputOutput, so if the procedure never assigns it,
                ' the check below sees 0 and reports FAIL.
                .Add("@RowCount", SqlDbType.Int)
                .Item("@RowCount").Value = 0
                .Item("@RowCount").Direction = ParameterDirection.InputOutput
                .Add("@Client_strId", SqlDbType.VarChar).Value = clientId
                .Add("@Workstation_strCode", SqlDbType.VarChar).Value = workstationCode
                .Add("@Client_strDescription", SqlDbType.NVarChar).Value = description
                .Add("@Client_strSalesChannel", SqlDbType.VarChar).Value = salesChannel
                .Add("@Client_strClientClass", SqlDbType.VarChar).Value = clientClass
            End With


            ' The return value and ErrorString are not used; success is judged only from
            ' @RowCount.
            ExecuteCmd(cmd, ErrorString)


            rowCount = 0
            ' Finds @RowCount by name among the parameters and reads the value the procedure wrote
            ' back.
            For param = 0 To cmd.Parameters.Count - 1
                If cmd.Parameters(param).ParameterName = "@RowCount" Then
                    rowCount = CInt(cmd.Parameters(param).Value)
                End If
            Next
            ' For example, a returned 0 produces a message naming spCreateClient and the client
            ' id, sets outcome to it, and logs it.
            If rowCount <= 0 Then
                ErrorString = mbrQuery & vbNewLine & "Problem creating client: " & clientId & vbNewLine & "Row count should be 1, instead it is: " & rowCount

                outcome = ErrorString
                ErrorMgr(0, ErrorString, "DataServices.CreateClient", msConfigUtilAppName)
                Return CreateMbr.FAIL
            End If

            Return CreateMbr.SUCCESS
        Catch ex As Exception
            outcome = ex.Message
            ErrorMgr(0, ex.Message, "DataServices.CreateClient", msConfigUtilAppName)
            Return CreateMbr.FAIL
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If cmd IsNot Nothing Then
                cmd = Nothing
            End If
            ' Runs after GetClientList's own Dispose, so Dispose is called twice on this instance
            ' during one CreateClient call.
            Dispose()
        End Try
    End Function

#End Region

#Region "UpdateClient"

    ''' <summary>
    ''' Forwards salesChannel as clientClass as well. outcome is ByRef but optional, so callers may
    ''' omit it.
    ''' </summary>
    Public Function UpdateClient(ByVal clientId As String, _
                                 Optional ByVal workstationCode As String = Nothing, _
                                 Optional ByVal description As String = Nothing, _
                                 Optional ByVal salesChannel As String = Nothing, _
                                 Optional ByVal status As Char? = Nothing, _
                                 Optional ByVal configXml As String = Nothing, _
                                 Optional ByRef outcome As String = "") As Boolean
        Return UpdateClient(clientId, workstationCode, description, salesChannel, salesChannel, status, configXml, outcome)
    End Function

    ''' <summary>
    ''' Parameters left as Nothing are passed through Nz with DBNull.Value before reaching
    ''' spUpdateClient. outcome is only written on failure; on success it keeps the caller's value.
    ''' </summary>
    Public Function UpdateClient(ByVal clientId As String, _
                                 Optional ByVal workstationCode As String = Nothing, _
                                 Optional ByVal description As String = Nothing, _
                                 Optional ByVal salesChannel As String = Nothing, _
                                 Optional ByVal clientClass As String = Nothing, _
                                 Optional ByVal status As Char? = Nothing, _
                                 Optional ByVal configXml As String = Nothing, _
                                 Optional ByRef outcome As String = "") As Boolean

        Dim ds As DataSet = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim rowCount As Integer
        Dim mbrQuery As String
        Dim collection As SqlParameterCollection
        Dim connectionError As String = ""

        Try
            ' Checked before connecting, so a missing id never opens a connection.
            If String.IsNullOrEmpty(clientId) Then
                outcome = "Must specify a Client Id."
                Return False
            End If

            ' The detailed connection error stays in connectionError; outcome gets only a generic
            ' message.
            If Not EstablishConnection(connectionError) Then
                outcome = "Could not establish a database connection."
                Return False
            End If

            mbrQuery = "spUpdateClient"
            cmd = New SqlCommand()

            With cmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = mbrQuery

                collection = .Parameters
                With collection
                    .Add("@Client_strId", SqlDbType.VarChar).Value = clientId
                    ' The same Nz(value, DBNull.Value) pattern applies to every optional
                    ' parameter, including the nullable Char status.
                    .Add("@Workstation_strCode", SqlDbType.VarChar).Value = Nz(workstationCode, DBNull.Value)
                    .Add("@Client_strDescription", SqlDbType.NVarChar).Value = Nz(description, DBNull.Value)
                    .Add("@Client_strSalesChannel", SqlDbType.VarChar).Value = Nz(salesChannel, DBNull.Value)
                    .Add("@Client_strClientClass", SqlDbType.VarChar).Value = Nz(clientClass, DBNull.Value)
                    .Add("@Client_strStatus", SqlDbType.Char).Value = Nz(status, DBNull.Value)
                    .Add("@Client_strConfigXml", SqlDbType.NText).Value = Nz(configXml, DBNull.Value)
                End With
            End With

            ' Success is judged from ExecuteCmd's return value here, unlike CreateClient, which
            ' reads an output parameter.
            rowCount = ExecuteCmd(cmd, connectionError)

            ' Zero or a negative count returns False, with a message pointing at the client id.
            If rowCount <= 0 Then
                outcome = "No rows were updated, check Client Id: " & clientId
                Return False
            End If

            Return True
        Catch ex As Exception
            outcome = ex.Message
            ErrorMgr(0, ex.Message, "DataServices.UpdateClient", msConfigUtilAppName)
            Return False
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If cmd IsNot Nothing Then
                cmd = Nothing
            End If
            Dispose()
        End Try
    End Function

#End Region

#Region "GetMember"

    ''' <summary>
    ''' Both the email and the password go to spGetMember as parameters; the result is the DataSet
    ''' GetDataSet returns.
    ''' </summary>
    Public Function GetMember(ByVal MemberEmail As String, ByVal MemberPassword As String, ByRef Outcome As String) As DataSet

        Dim ErrorString As String = ""
        Dim ParamNames(1, 1) As String

        'Initialize outcome on public (inbound) methods
        Outcome = OUT_OK
        Try
            '-----Must establish connection to the database
            If Not EstablishConnection(ErrorString) Then
                Outcome = "Could Not Retrieve Member: " & ErrorString
                Return Nothing
            End If
            '-----Setup Parameters
            ParamNames(0, 0) = "@Members_strEmailAddress"
            ParamNames(1, 0) = MemberEmail
            ParamNames(0, 1) = "@Members_strPassword"
            ParamNames(1, 1) = MemberPassword
            '-----Now Call the SP
            Return GetDataSet("spGetMember", ParamNames, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(0, ex.Message, "DataServices.GetMember", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

#End Region

    Public Function GetMemberByEmail(ByVal MemberEmail As String, ByRef Outcome As String) As DataSet
        Dim ErrorString As String = ""
        ' A single column, because spGetMemberByEmail takes only the email parameter.
        Dim ParamNames(1, 0) As String

        'Initialize outcome on public (inbound) methods
        Outcome = OUT_OK
        Try
            '-----Must establish connection to the database
            If Not EstablishConnection(ErrorString) Then
                Outcome = "Could Not Retrieve Member By Email: " & ErrorString
                Return Nothing
            End If
            '-----Setup Parameters
            ParamNames(0, 0) = "@Members_strEmailAddress"
            ParamNames(1, 0) = MemberEmail
            '-----Now Call the SP
            Return GetDataSet("spGetMemberByEmail", ParamNames, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(0, ex.Message, "DataServices.GetMember", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function
#End Region

#Region "Supporting Functions"

#Region "SQLStr"

    ''' <summary>
    ''' Turns a value into text to embed in SQL. The branch is chosen by the VB type name, and
    ''' numbers and dates use en-US formatting so the result does not depend on the server's
    ''' culture.
    ''' </summary>
    Public Shared Function SQLStr(ByVal vInput As Object) As String
        Dim sType As String
        Dim culture As New CultureInfo("en-US")

        Try
            ' Nothing and DBNull both become the unquoted keyword NULL.
            If vInput Is Nothing Then
                Return "NULL"
            End If
            If vInput Is DBNull.Value Then
                Return "NULL"
            End If
            ' TypeName gives VB names, e.g. "String", "Integer", "Date", which are uppercased for
            ' matching.
            sType = UCase(TypeName(vInput))
            Select Case sType
                'handle strings, single quotes must be doubled up for MS SQL
                Case "STRING", "CHAR"
                    ' Returns a Unicode literal: "O'Brien" becomes N'O''Brien'.
                    Return "N'" & HandleQuotes(vInput) & "'"
                Case "BOOLEAN"
                    'handle boolean, subsitute 0 or -1 for T/F
                    If vInput Then
                        Return "-1"
                    Else
                        Return "0"
                    End If
                Case "INTEGER", "LONG", "SHORT", "BYTE"
                    'simple numerics don't need to be quoted
                    Return Trim(vInput)
                Case "SINGLE", "DOUBLE", "CURRENCY", "DECIMAL"
                    'all numerics may contain a period for decimals
                    Return CDec(vInput).ToString(culture.NumberFormat)
                Case "DBNULL", "NOTHING"
                    Return "NULL"
                Case "DATE"
                    'NOTE - this does the same as a string, but the object is cast as a date before calling str for the string content
                    Return "'" & CDate(vInput).ToString("MM/dd/yyyy HH:mm:ss", culture.DateTimeFormat) & "'"
                Case Else
                    ' Any other type, e.g. a Guid, gives a lone single quote, the same text the
                    ' Catch returns.
                    Return "'"
            End Select
        Catch ex As Exception
            '-----If error on conversion, set to blank string (only case is where we pass a date then a date function adds or subtracts a string from the date
            Return "'"
        End Try
    End Function

    ''' <summary>
    ''' Doubles every single quote by repeatedly splitting the text at the next one. A string with
    ''' no quotes, including an empty one, comes back unchanged.
    ''' </summary>
    Private Shared Function HandleQuotes(ByVal sInput As String) As String
        Dim sWork As String
        Dim sNew As String
        Dim lQuote As Integer

        sNew = ""
        sWork = sInput
        lQuote = 1
        'look for additional occurences of a quote
        Do Until lQuote = 0
            ' InStr is 1-based and returns 0 when no quote remains, which ends the loop.
            lQuote = InStr(1, sWork, "'")
            'if you find an "'", double it up
            If lQuote Then
                ' Tracing "a'b'c": the first pass gives sNew "a''" and sWork "b'c"; the second
                ' gives "a''b''" and "c"; the third finds none.
                sNew = sNew & Left(sWork, lQuote - 1) & "''"
                sWork = Right(sWork, Len(sWork) - lQuote)
            End If
        Loop
        ' The text after the last quote is appended, so the trace above returns "a''b''c".
        Return sNew & sWork
    End Function

#End Region

#Region "Error Handling / General Utilities"


#Region "HandleDataException"

    ''' <summary>
    ''' Builds one log message from every SqlError in the exception and reports through IsDeadlock
    ''' whether any of them was error 1205, SQL Server's deadlock victim error.
    ''' </summary>
    Private Sub HandleDataException(ByVal excSQL As SqlException, ByVal METHOD As String, Optional ByRef IsDeadlock As Boolean = False, Optional ByVal SQLStmt As String = "")
        Dim objError As SqlError
        Dim sMsg As String = ""
        ' Reset first so the caller never sees a value left from an earlier call.
        IsDeadlock = False

        Try
            sMsg = "SQL Exception Handled for Stmt: " & SQLStmt & vbNewLine
            For Each objError In excSQL.Errors
                '-----Deadlock is a common issue on certain MS configurations, check for it and retry if necessary
                If objError.Number = 1205 Then IsDeadlock = True
                ' Each error adds one line with its number, message, procedure and line, so a
                ' batch with several errors is logged as a single entry.
                sMsg += "SQL Error Number: " & objError.Number & " Description: " & objError.Message & " Procedure: " & objError.Procedure & " Line: " & objError.LineNumber & vbNewLine
            Next

            ' The log source is CLASSNAME followed by the caller-supplied method name.
            ErrorMgr(0, sMsg, CLASSNAME & METHOD & ".HandleDataException", msConfigUtilAppName)
        Catch ex As Exception
            ErrorMgr(0, "VB Exception in Handle Data Exception: " & ex.Message, CLASSNAME & METHOD & ".HandleDataException", msConfigUtilAppName)
        Finally

        End Try
    End Sub

#End Region

#Region "DataSvcPause"

    ''' <summary>
    ''' Blocks the calling thread by polling the system clock until WaitSecs seconds have
    ''' passed.
    ''' </summary>
    Private Sub DataSvcPause(ByVal WaitSecs As Integer)
        Dim sPause As Double
        Dim sStart As Double


        ' Time is measured in fractional seconds on the UTC clock, so local clock changes such as
        ' daylight saving do not shorten or stretch the wait.
        sStart = Date.UtcNow.Ticks / TimeSpan.TicksPerSecond
        ' With WaitSecs = 2 and a start of 100.0 s, the loop exits at the first reading above
        ' 102.0.
        sPause = sStart + WaitSecs

        ' An empty loop that spins the CPU the whole time instead of sleeping. A zero or negative
        ' WaitSecs returns almost at once.
        Do
        Loop Until Date.UtcNow.Ticks / TimeSpan.TicksPerSecond > sPause

    End Sub

#End Region

#Region "HasRows"

    ''' <summary>
    ''' True as soon as any table has at least one row, so a DataSet whose first table is empty but
    ''' whose second has rows still counts.
    ''' </summary>
    Public Shared Function HasRows(ByVal DataSet As DataSet) As Boolean

        If DataSet Is Nothing Then
            Return False
        End If

        ' A DataSet with no tables skips the loop and returns False.
        For Each dt As DataTable In DataSet.Tables
            If dt.Rows.Count > 0 Then
                Return True
            End If
        Next

        ' Reached when DataSet has no tables or every table is empty.
        Return False

    End Function


#End Region

#End Region


#End Region

#End Region
#End Region
End Class
