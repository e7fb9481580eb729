' Wraps MySQL access: connections come from the DB and DBNew strings in configuration, and helpers
' run caller-supplied SQL on db for commands, scalars, tables, new codes, serials and checks. Six
' helpers open db, run one command and close it again, so they expect db to be closed on entry.
' The adapter helpers leave opening and closing to Fill. Several helpers turn failures into
' sentinel return values instead of raising them.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Configuration
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Net

Public Class myDataClass

    ''' <summary>
    ''' db serves every database helper below; no method in this class uses dbnew.
    ''' </summary>
    Public db As MySqlConnection
    Public dbnew As MySqlConnection

    Public Sub New()

        db = New MySqlConnection
        db.ConnectionString = ConfigurationManager.ConnectionStrings("DB").ToString
        dbnew = New MySqlConnection
        dbnew.ConnectionString = ConfigurationManager.ConnectionStrings("DBNew").ToString
    End Sub

    ''' <summary>
    ''' Returns a new, unopened connection to the DB string, separate from db. The caller owns it
    ''' and must open and close it.
    ''' </summary>
    Public Function MyCustomCon() As MySqlConnection
        Dim db1 As MySqlConnection
        db1 = New MySqlConnection
        db1.ConnectionString = ConfigurationManager.ConnectionStrings("DB").ToString
        Return db1
    End Function

    ''' <summary>
    ''' Returns 0 on success. On failure it closes db and returns the Err.Number set from the caught
    ''' exception, so callers test for 0.
    ''' </summary>
    Public Function Data_Process(ByVal sql As String) As Integer

        Dim cmd As MySqlCommand
        Try
            db.Open()
            cmd = New MySqlCommand(sql, db)
            cmd.ExecuteNonQuery()
            db.Close()
            Return 0
        Catch
            db.Close()
            Return Err.Number
        End Try
    End Function

    Public Function Combo_Populate_Data(ByVal MySql As String) As DataView
        Dim DS As DataSet
        Dim MysqlAdaptor As MySqlDataAdapter
        MysqlAdaptor = New MySqlDataAdapter(MySql, db)
        DS = New DataSet
        MysqlAdaptor.Fill(DS, "MyComboData")
        Combo_Populate_Data = DS.Tables("MyComboData").DefaultView
        DS.Dispose()
        MysqlAdaptor.Dispose()
    End Function

    Public Function DataTable_Populate(ByVal MySql As String) As DataTable
        Dim DS As DataSet
        Dim MysqlAdaptor As MySqlDataAdapter
        MysqlAdaptor = New MySqlDataAdapter(MySql, db)
        DS = New DataSet
        MysqlAdaptor.Fill(DS, "MyTable")
        DataTable_Populate = DS.Tables("MyTable")
        DS.Dispose()
        MysqlAdaptor.Dispose()
    End Function

    ''' <summary>
    ''' Unlike the two helpers above, this one returns the DataSet undisposed, with the table named
    ''' by MyTableName.
    ''' </summary>
    Public Function DataSet_Populate(ByVal MySql As String, ByVal MyTableName As String) As DataSet
        Dim DS As DataSet
        Dim MysqlAdaptor As MySqlDataAdapter
        MysqlAdaptor = New MySqlDataAdapter(MySql, db)
        DS = New DataSet
        MysqlAdaptor.Fill(DS, MyTableName)
        Return DS
    End Function

    ''' <summary>
    ''' db.Open sits outside the Try, so a connection failure propagates. With no rows,
    ''' ExecuteScalar returns Nothing and ToString throws, which is caught; a NULL value's ToString
    ''' gives an empty string. Both cases therefore return an empty string.
    ''' </summary>
    Public Function Return_Scalar(ByVal MySql As String) As String
        Dim result As String
        Dim cmd As New MySqlCommand(MySql, db)
        db.Open()
        Try
            result = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            result = ""
        End Try
        db.Close()
        Return result
    End Function

    ''' <summary>
    ''' For an empty mTable the result is 1 formatted, so CodeFormat 0000 gives 0001. Otherwise
    ''' MySql's scalar goes through Val, then 1 is added, so 0041 gives 0042. Any error returns an
    ''' empty string.
    ''' </summary>
    Public Function Max_Code_Gen(ByVal MySql As String, ByVal mTable As String, ByVal CodeFormat As String) As String
        Dim mycountSql As String
        Try
            mycountSql = "select count(*) from " + mTable
            Dim countCmd As New MySqlCommand(mycountSql, db)
            Dim mycount As Integer
            db.Open()
            mycount = countCmd.ExecuteScalar
            If mycount = 0 Then
                Max_Code_Gen = Format(1, CodeFormat)
            Else
                Dim cmd As New MySqlCommand(MySql, db)
                Max_Code_Gen = Format(Val(cmd.ExecuteScalar) + 1, CodeFormat)
            End If
        Catch ex As Exception
            Max_Code_Gen = ""
        End Try
        db.Close()
    End Function

    ''' <summary>
    ''' If the scalar cannot be converted, including a NULL that CInt rejects, the serial is 1. Open
    ''' failures propagate.
    ''' </summary>
    Public Function Max_Serial_Gen(ByVal MySql As String) As Integer
        Dim cmd As New MySqlCommand(MySql, db)
        db.Open()
        Try
            Max_Serial_Gen = CInt(cmd.ExecuteScalar) + 1
        Catch ex As Exception
            Max_Serial_Gen = 1
        End Try
        db.Close()
    End Function

    Public Function GetIPAddress() As String

        Dim stIPAddress As String, strPart As String
        Dim strHostname As String
        Dim strLocalIP As String = ""
        ' Get the local computer host name.
        strHostname = System.Net.Dns.GetHostName()
        ' Get the local computer IP address.
        stIPAddress = System.Net.Dns.GetHostEntry(strHostname).AddressList(0).ToString()

        While Len(stIPAddress) <> 0

            If InStr(1, stIPAddress, ".") = 0 Then
                strLocalIP = strLocalIP + stIPAddress
                stIPAddress = ""
            Else
                strPart = Left(stIPAddress, InStr(1, stIPAddress, ".") - 1)
                strLocalIP = strLocalIP + strPart
                stIPAddress = Mid(stIPAddress, InStr(1, stIPAddress, ".") + 1)
            End If

        End While
        Return strLocalIP
    End Function

    ''' <summary>
    ''' Any error at all gives False, so True only means the SELECT ran.
    ''' </summary>
    Public Function CheckTableExist(ByVal localTable As String) As Boolean
        Dim MyCmd As MySqlCommand
        Dim MySql As String
        CheckTableExist = False
        db.Open()
        Try
            MySql = "select * from " & localTable
            MyCmd = New MySqlCommand(MySql, db)
            MyCmd.ExecuteNonQuery()
            CheckTableExist = True
        Catch ex As Exception
            CheckTableExist = False
        End Try
        db.Close()
        Return CheckTableExist
    End Function

    Public Function DuplicateChecking(ByVal Sql As String) As Integer
        Dim MysqlComm As MySqlCommand
        Dim myReader As MySqlDataReader
        Try
            MysqlComm = New MySqlCommand(Sql, db)
            db.Open()
            myReader = MysqlComm.ExecuteReader
            myReader.Read()
            ' An error returns 0, the same value as finding no row.
            If myReader.HasRows = True Then
                DuplicateChecking = 1
                myReader.Close()
                db.Close()
                Exit Function
            Else
                DuplicateChecking = 0
                myReader.Close()
                db.Close()
                Exit Function
            End If
        Catch ex As Exception
            DuplicateChecking = 0
            db.Close()
            Exit Function
        End Try
    End Function

    Public Function DynamicMenuList(ByVal mLoginStat As Boolean) As String
        Dim MyStringMenu As String
        ' Logged-out users get only the login link; logged-in users get five admin links as list
        ' items.
        If mLoginStat = False Then
            MyStringMenu = "<li><a href='login.aspx'>Admin Login</a></li>"
        Else
            MyStringMenu = "<li><a href='subjects.aspx'>Subject Entry</a></li>"
            MyStringMenu += "<li><a href='resultentry.aspx'>Result Entry</a></li>"
            MyStringMenu += "<li><a href='changepwd.aspx'>Change Password</a></li>"
            MyStringMenu += "<li><a href='createuser.aspx'>Create User</a></li>"
            MyStringMenu += "<li><a href='Logout.aspx'>Logout</a></li>"
        End If
        DynamicMenuList = MyStringMenu
    End Function

End Class
