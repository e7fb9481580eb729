' Builds ASP.NET TreeView hierarchies from flat tables. In menumast, a row's SCode names its
' parent's Code; in the member data, a row's BatchID names its parent's code. Each public method
' loads its whole table once into a DataTable field, adds the root nodes itself, and then hands
' each root to a private recursive helper that searches that same field for children. The helpers
' therefore work only after their public method has filled the field.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Linq
Imports System.Web
Imports System.Web.UI.HtmlControls

Public Class MyTreeClass

    Private objDataClass As New myDataClass
    Private SqlInf As String
    Private MySqlCmd As MySqlCommand
    Private my_DA As MySqlDataAdapter
    Private my_DS As DataSet
    Private my_DT As DataTable
    Private my_DA1 As MySqlDataAdapter
    Private my_DS1 As DataSet
    Private my_DT1 As DataTable
    Private SqlStr As String

    ''' <summary>
    ''' Adds each row whose SCode equals parentCode under parentNode, then recurses on that row's
    ''' Code, so the tree's depth follows the data. The codes must not form a cycle, or the
    ''' recursion never ends.
    ''' </summary>
    Private Sub treeNode_Population(ByVal parentCode As String, ByVal parentNode As TreeNode)

        Dim node As TreeNode

        ' Field(Of String) gives Nothing for a NULL column, and VB string equality treats Nothing
        ' as equal to an empty string, so NULL and empty SCode values match alike.
        Dim query = From menumast In my_DT
            Where menumast.Field(Of String)("SCode") = parentCode
            Select Code = menumast.Field(Of String)("Code"), MenuName = menumast.Field(Of String)("MenuName"), MenuURL = menumast.Field(Of String)("MenuURL")

        For Each menuRow In query
            node = New TreeNode(menuRow.MenuName)
            node.Value = menuRow.Code
            node.NavigateUrl = menuRow.MenuURL
            parentNode.ChildNodes.Add(node)
            treeNode_Population(menuRow.Code, node)
        Next

    End Sub

    ''' <summary>
    ''' Fills vTree with the menumast rows whose SCode is SCode, each followed by the rows below it.
    ''' Existing nodes are cleared first. Top-level rows hold an empty SCode.
    ''' </summary>
    Public Sub Tree_Populate(ByVal vTree As TreeView, ByVal SCode As String)

        my_DA = New MySqlDataAdapter("Select Code,SCode,MenuName,MenuURL from menumast", objDataClass.db)
        my_DS = New DataSet
        ' Fill opens and closes the connection itself. The full table stays in my_DT so the helper
        ' can search it without further queries.
        my_DA.Fill(my_DS, "Menu_Mast")
        my_DT = my_DS.Tables("Menu_Mast")

        vTree.Nodes.Clear()

        Dim query = From menumast In my_DT
            Where menumast.Field(Of String)("SCode") = SCode
            Select Code = menumast.Field(Of String)("Code"), MenuName = menumast.Field(Of String)("MenuName"), MenuURL = menumast.Field(Of String)("MenuURL")

        For Each menuRow In query
            Dim node As TreeNode = New TreeNode(menuRow.MenuName)
            node.Value = menuRow.Code
            node.NavigateUrl = menuRow.MenuURL
            vTree.Nodes.Add(node)
            treeNode_Population(menuRow.Code, node)
        Next
        my_DS.Dispose()
        my_DA.Dispose()
    End Sub

    Public Sub Tree_Populate_Agent(ByVal vTree As TreeView, ByVal MemID As String, ByVal UserType As String)

        ' User type 051 loads every member. Any other type loads only members joined to memdetl
        ' rows whose BatchID is MemID, and a Nothing MemID is passed as an empty string.
        If UserType = "051" Then
            my_DA1 = New MySqlDataAdapter("Select MemCode,MemName,BatchID from memmast", objDataClass.db)
        Else
            Dim selectCmd As New MySqlCommand("Select c.MemCode,a.MemName,a.BatchID from memmast a,memdetl c where a.MemCode=c.MemCode and c.BatchID=@BatchID", objDataClass.db)
            selectCmd.Parameters.AddWithValue("@BatchID", If(MemID, ""))
            my_DA1 = New MySqlDataAdapter(selectCmd)
        End If

        my_DS1 = New DataSet
        my_DA1.Fill(my_DS1, "Mem_Mast")
        my_DT1 = my_DS1.Tables("Mem_Mast")

        vTree.Nodes.Clear()
        Dim level As Integer = 1

        ' Roots are rows whose BatchID is MemID, except MemID's own row. For example, with MemID
        ' M1, a row M2 in batch M1 becomes a root, and a row M3 in batch M2 becomes its child.
        Dim query = From memmast In my_DT1
            Where memmast.Field(Of String)("BatchID") = MemID And Not memmast.Field(Of String)("memCode") = MemID
            Select MemCode = memmast.Field(Of String)("memCode"), MemName = memmast.Field(Of String)("memName")

        For Each member In query
            Dim node As TreeNode = New TreeNode(member.MemName + "  ( " + member.MemCode + " )")
            node.Value = member.MemCode
            vTree.Nodes.Add(node)
            treeNode_Population_Agent(member.MemCode, node, level)
        Next
        my_DS1.Dispose()
        my_DA1.Dispose()
    End Sub

    ''' <summary>
    ''' Children are rows whose BatchID equals parentCode. Unlike the root query, no self row is
    ''' excluded here, so a row whose BatchID is its own code would recurse without end.
    ''' </summary>
    Private Sub treeNode_Population_Agent(ByVal parentCode As String, ByVal parentNode As TreeNode, ByVal level As Integer)
        Dim node As TreeNode
        level = level + 1
        Dim query = From memmast In my_DT1
            Where memmast.Field(Of String)("BatchID") = parentCode
            Select MemCode = memmast.Field(Of String)("memCode"), MemName = memmast.Field(Of String)("memName")

        For Each member In query
            node = New TreeNode(member.MemName + "  ( " + member.MemCode + " )")
            node.Value = member.MemCode
            parentNode.ChildNodes.Add(node)
            treeNode_Population_Agent(member.MemCode, node, level)
        Next
    End Sub

End Class
