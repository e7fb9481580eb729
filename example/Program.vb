' Does a page's part: prints the company details, the member tree for the member code and user
' type given on the command line, the menu tree and the logged-in menu list.
Module Program

    Sub Main(ByVal args As String())
        Dim details As String() = New Company().CompDtls()
        Console.WriteLine("Company: " + String.Join(" | ", details, 1, 4))

        Dim trees As New MyTreeClass
        Dim tree As New TreeView
        trees.Tree_Populate_Agent(tree, args(0), args(1))
        Console.WriteLine("Members below " + args(0) + ":")
        PrintNodes(tree.Nodes, 1)

        trees.Tree_Populate(tree, "")
        Console.WriteLine("Menu:")
        PrintNodes(tree.Nodes, 1)

        Console.WriteLine(New myDataClass().DynamicMenuList(True))
    End Sub

    Sub PrintNodes(ByVal nodes As TreeNodeCollection, ByVal depth As Integer)
        For Each node As TreeNode In nodes
            Console.WriteLine(New String(" "c, depth * 2) + node.Text + If(node.NavigateUrl = "", "", "  " + node.NavigateUrl))
            PrintNodes(node.ChildNodes, depth + 1)
        Next
    End Sub

End Module
