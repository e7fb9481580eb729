' Reads the first row of the company table into a string array, using a new myDataClass connection
' that it opens and closes within the one call.
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Linq
Imports System.Web
Imports System.Web.UI.HtmlControls

Public Class Company

    Public Function CompDtls() As String()

        Dim myDataClassObj As New myDataClass
        ' There are fifteen slots, 0 to 14. Only 1 to 4 get column values (code, name, address,
        ' telephone). Slots 5 to 14 stay empty strings, and slot 0 is never set, so it stays
        ' Nothing.
        Dim ReturnArray(14) As String
        ReturnArray(1) = "" : ReturnArray(2) = "" : ReturnArray(3) = "" : ReturnArray(4) = ""
        ReturnArray(5) = "" : ReturnArray(6) = "" : ReturnArray(7) = "" : ReturnArray(8) = ""
        ReturnArray(9) = "" : ReturnArray(10) = "" : ReturnArray(11) = "" : ReturnArray(12) = ""
        ReturnArray(13) = "" : ReturnArray(14) = ""
        Dim SqlStr As String
        Dim MyRead As MySqlDataReader
        Dim MySqlCmd As MySqlCommand
        Try
            SqlStr = "select CompCode,CompName,CompAddr,CompTelNo from company"
            MySqlCmd = New MySqlCommand(SqlStr, myDataClassObj.db)
            myDataClassObj.db.Open()
            MyRead = MySqlCmd.ExecuteReader
            MyRead.Read()
            ' HasRows tells whether the query returned anything, so an empty table returns the
            ' array of empty strings. When there are several rows, only the first is read.
            If MyRead.HasRows = True Then
                ReturnArray(1) = MyRead.Item("CompCode").ToString
                ReturnArray(2) = MyRead.Item("CompName").ToString
                ReturnArray(3) = MyRead.Item("CompAddr").ToString
                ReturnArray(4) = MyRead.Item("CompTelNo").ToString
                MyRead.Close()
                myDataClassObj.db.Close()
                Return ReturnArray
            Else
                MyRead.Close()
                myDataClassObj.db.Close()
                Return ReturnArray
            End If
        Catch ex As Exception
            myDataClassObj.db.Close()
            Return ReturnArray
        End Try
    End Function

End Class
