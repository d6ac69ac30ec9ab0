' Recursive helpers over a WinForms TreeNode subtree for check boxes, expansion state and child
' lookup by name. Check state is counted at the leaves: CountSelectedDescendantNodes counts
' checked leaves and CountAllDescendantNodes counts all leaves. checkParents, GetLeafNodes and
' GetOnlySelected compare those counts to set a node's state or to decide whether its children are
' kept. checkNodes pushes a node's state down and checkParents pulls it up. The paths
' GetExpandedPaths returns can be passed to ExpandPath to reopen the same branches.
Imports System.Runtime.CompilerServices

Public Module TreeNodeExtensions

    <Extension()> _
    Sub checkNodes(ByRef node As TreeNode)
        For Each n As TreeNode In node.Nodes
            n.Checked = node.Checked
            checkNodes(n)
        Next
    End Sub

    <Extension()> _
    Sub checkParents(ByRef node As TreeNode)
        node.Checked = TreeNodeExtensions.CountSelectedDescendantNodes(node) > 0
        If node.Parent IsNot Nothing Then
            checkParents(node.Parent)
        End If
    End Sub

    <Extension()> _
    Function GetLeafNodes(ByRef rootNode As TreeNode) As IEnumerable(Of TreeNode)
        Dim selectedOnly As Boolean = False
        Return GetLeafNodes(rootNode, selectedOnly)
    End Function

    ''' <summary>
    ''' With selectedOnly, an unchecked node prunes its whole subtree, even if leaves below it are
    ''' checked. When treatFullAsLeafs is also set, a node whose leaves are all checked is returned
    ''' in their place: a checked node with three checked leaves gives itself, and with two of three
    ''' checked it gives those two. treatFullAsLeafs applies only to rootNode, because the recursive
    ''' call leaves it False.
    ''' </summary>
    <Extension()> _
    Function GetLeafNodes(ByRef rootNode As TreeNode,
                          ByVal selectedOnly As Boolean,
                          Optional ByVal treatFullAsLeafs As Boolean = False) As IEnumerable(Of TreeNode)
        Dim result As New List(Of TreeNode)

        If selectedOnly AndAlso Not rootNode.Checked Then
            Return result
        End If

        If rootNode.Nodes.Count > 0 AndAlso
                Not (selectedOnly AndAlso
                     treatFullAsLeafs AndAlso
                     TreeNodeExtensions.CountAllDescendantNodes(rootNode) =
                     TreeNodeExtensions.CountSelectedDescendantNodes(rootNode)) Then

            For Each n As TreeNode In rootNode.Nodes
                result.AddRange(GetLeafNodes(n, selectedOnly))
            Next
        Else
            result.Add(rootNode)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Returns the FullPath of each expanded node that has no expanded child, descending only
    ''' through expanded nodes; a collapsed node gives an empty list.
    ''' </summary>
    <Extension()> _
     Function GetExpandedPaths(ByRef node As TreeNode) As List(Of String)
        Dim result As New List(Of String)
        Dim count As Integer
        If node.IsExpanded Then
            count = (From s As TreeNode In node.Nodes.Cast(Of Object) Where s.IsExpanded Select s).Count
            If count > 0 Then
                For Each n As TreeNode In node.Nodes
                    result.AddRange(GetExpandedPaths(n))
                Next
            Else
                result.Add(node.FullPath)
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Counts leaves, not all descendants: one child with two leaves plus one leaf child gives 3. A
    ''' leaf itself gives 0, unlike CountSelectedDescendantNodes.
    ''' </summary>
    <Extension()> _
    Function CountAllDescendantNodes(ByRef node As TreeNode) As Integer
        Dim iCount As Integer
        For Each n As TreeNode In node.Nodes
            If n.Nodes.Count > 0 Then
                iCount = iCount + CountAllDescendantNodes(n)
            Else
                iCount = iCount + 1
            End If
        Next
        Return iCount
    End Function

    ''' <summary>
    ''' Counts checked leaves; a leaf returns 1 when checked and 0 otherwise.
    ''' </summary>
    <Extension()> _
    Function CountSelectedDescendantNodes(ByRef node As TreeNode) As Integer
        Dim result As Integer
        If node.Nodes.Count > 0 Then
            For Each n As TreeNode In node.Nodes
                result = result + CountSelectedDescendantNodes(n)
            Next
        Else
            result = IIf(node.Checked, 1, 0)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns a copy of the node holding only the branches with at least one checked leaf;
    ''' unchecked leaf children are dropped.
    ''' </summary>
    <Extension()> _
     Function GetOnlySelected(ByRef node As TreeNode,
                              Optional treatFullAsLeafs As Boolean = False) As TreeNode

        ' Clone copies the whole subtree, so the children are cleared and rebuilt from the
        ' filtered recursion.
        Dim result As TreeNode = node.Clone
        result.Nodes.Clear()
        For Each n As TreeNode In node.Nodes
            If CountSelectedDescendantNodes(n) > 0 Then
                ' With treatFullAsLeafs, a node with a Tag whose leaves are all checked is returned with
                ' no children.
                If Not treatFullAsLeafs OrElse node.Tag Is Nothing OrElse Not _
                    (CountAllDescendantNodes(node) = CountSelectedDescendantNodes(node)) Then
                    result.Nodes.Add(GetOnlySelected(n, treatFullAsLeafs))
                End If
            End If
        Next

        Return result
    End Function

    <Extension()> _
    Sub ExpandPath(ByRef node As TreeNode,
                   path As String)
        ' The separator check stops a node "A\B" from being expanded for the path "A\Bc". The node
        ' must belong to a TreeView whenever path is not its own FullPath.
        If path = node.FullPath OrElse path.StartsWith(node.FullPath & node.TreeView.PathSeparator) Then
            node.Expand()
            For Each n As TreeNode In node.Nodes
                ExpandPath(n, path)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Searches direct children only and stops at the first matching name.
    ''' </summary>
    <Extension()> _
    Function ContainsChild(ByRef node As TreeNode,
                           name As String) As Boolean
        Dim result As Boolean = False
        For Each n As TreeNode In node.Nodes
            If n.Name = name Then
                result = True
                Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns every direct child with that name, since names need not be unique, or an empty list.
    ''' </summary>
    <Extension()> _
    Function GetChildren(ByRef node As TreeNode,
                         name As String) As IEnumerable(Of TreeNode)
        Dim result As New List(Of TreeNode)
        For Each n As TreeNode In node.Nodes
            If n.Name = name Then
                result.Add(n)
            End If
        Next
        Return result
    End Function

End Module
