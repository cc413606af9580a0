' Collects tree list nodes whose value in one named column matches a search string, during a
' DevExpress tree list node traversal that calls Execute once per visited node. Matching is
' case-insensitive, either on equality or on containment. The count and the node list grow
' together, so SearchCount always equals SearchList.Count, and both accumulate across traversals
' with the same instance.
Imports DevExpress.XtraTreeList.Nodes

Public Class MyNodeOperation_Search
    Inherits DevExpress.XtraTreeList.Nodes.Operations.TreeListOperation

    Private search_column As String
    Private search_string As String
    Private search_count As Integer
    Private search_lst As New List(Of TreeListNode)
    Private search_fullMatch As Boolean
    Public Sub New(searchStr As String, searchColumn As String)
        ' Only the search string is trimmed, so a full match fails against a cell whose text has
        ' leading or trailing spaces.
        search_string = searchStr.ToUpper.Trim
        search_count = 0
        search_column = searchColumn
        search_lst.Clear()
        search_fullMatch = False
    End Sub
    Public Sub New(searchStr As String, searchColumn As String, searchFullMatch As Boolean)
        search_string = searchStr.ToUpper.Trim
        search_count = 0
        search_column = searchColumn
        search_lst.Clear()
        search_fullMatch = searchFullMatch
    End Sub
    Public Overrides Sub Execute(ByVal node As DevExpress.XtraTreeList.Nodes.TreeListNode)

        'request a 'full' match rather than a 'partial' match
        If search_fullMatch = True Then
            If node(search_column).ToString.ToUpper = search_string Then
                search_count += 1
                search_lst.Add(node)
            End If
        Else
            ' Containment makes an empty search string match every visited node.
            If node(search_column).ToString.ToUpper.Contains(search_string) Then
                search_count += 1
                search_lst.Add(node)
            End If
        End If

    End Sub

    Public ReadOnly Property SearchCount() As Integer
        Get
            Return search_count
        End Get
    End Property

    Public ReadOnly Property SearchList() As List(Of TreeListNode)
        Get
            Return search_lst
        End Get
    End Property

End Class
