' A Windows Forms tree view with three optional behaviours. When only one root may be open,
' opening or selecting a root closes the other roots. Selecting a node that has children can be
' moved to its first child. Expanding or collapsing by double click can be blocked: the mouse
' handlers set and clear a flag that the before-expand and before-collapse handlers read. On
' validation the selected node is painted in highlight colours and remembered, and the next
' selection restores that node to the tree's own colours.
Option Explicit On
Option Infer Off
Option Strict On

Namespace Controles
Public Class TreeView
    Inherits System.Windows.Forms.TreeView
    Private _DevelopperNoeudReduireAutresNoeuds As Boolean
    Private _EmpecherSelectionNoeudParent As Boolean
    Private _EmpecherDevelopperReduireDoubleClic As Boolean

    ''' <summary>
    ''' Set by OnMouseDown when the press is the second click or later, and cleared by OnMouseUp.
    ''' </summary>
    Private _DoubleClic As Boolean
    ''' <summary>
    ''' Set only in OnValidating and never reset to Nothing, so each later selection repaints this
    ''' same node in the tree's colours.
    ''' </summary>
    Private _NoeudPrecedentSelectionne As System.Windows.Forms.TreeNode

    Public Overloads Property DoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

    ''' <summary>
    ''' Any assignment collapses the whole tree and clears the selection, even when the value does
    ''' not change.
    ''' </summary>
    Property DevelopperNoeudReduireAutresNoeuds() As Boolean
        Set(ByVal value As Boolean)
            _DevelopperNoeudReduireAutresNoeuds = value
            CollapseAll()
            SelectedNode = Nothing
        End Set
        Get
            Return _DevelopperNoeudReduireAutresNoeuds
        End Get
    End Property

    Public Property EmpecherDevelopperReduireDoubleClic() As Boolean
        Set(ByVal value As Boolean)
            _EmpecherDevelopperReduireDoubleClic = value
        End Set
        Get
            Return _EmpecherDevelopperReduireDoubleClic
        End Get
    End Property

    Property EmpecherSelectionNoeudParent() As Boolean
        Set(ByVal value As Boolean)
            _EmpecherSelectionNoeudParent = value
        End Set
        Get
            Return _EmpecherSelectionNoeudParent
        End Get
    End Property

    Sub New()
        MyBase.DoubleBuffered = False
        _DevelopperNoeudReduireAutresNoeuds = False
        _EmpecherDevelopperReduireDoubleClic = False
        _EmpecherSelectionNoeudParent = False
    End Sub

    Protected Overloads Overrides Sub OnBeforeSelect(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        MyBase.OnBeforeSelect(e)

        ' Applies only to root nodes. If a child of root A is selected and root B is clicked, A
        ' collapses and B expands.
        If _DevelopperNoeudReduireAutresNoeuds AndAlso e.Node.Parent Is Nothing Then

            If SelectedNode IsNot Nothing Then
                If SelectedNode.Parent Is Nothing Then
                    If SelectedNode.GetHashCode <> e.Node.GetHashCode Then SelectedNode.Collapse()
                Else
                    If SelectedNode.Parent.GetHashCode <> e.Node.GetHashCode Then SelectedNode.Parent.Collapse()
                End If
            End If
            If Not e.Node.IsExpanded Then e.Node.Expand()
        End If

        ' Selecting the first child raises OnBeforeSelect again, so with A > A1 > A1a a click on A
        ' ends on A1a.
        If _EmpecherSelectionNoeudParent Then
            If e.Node.Nodes.Count > 0 Then
                e.Cancel = True
                SelectedNode = e.Node.Nodes(0)
            End If
        End If
    End Sub

    Protected Overloads Overrides Sub OnAfterSelect(ByVal e As System.Windows.Forms.TreeViewEventArgs)
        ' Réactiver le background precedant, si on click ailleurs comme dans le fonds de l'arbre.
        If _NoeudPrecedentSelectionne IsNot Nothing Then
            _NoeudPrecedentSelectionne.BackColor = BackColor
            _NoeudPrecedentSelectionne.ForeColor = ForeColor
        End If

        MyBase.OnAfterSelect(e)
    End Sub

    Protected Overloads Overrides Sub OnBeforeCollapse(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        ' The flag records a double click from its mouse press to its release. It is set before
        ' the tree reacts to the double click, so the toggle is cancelled here.
        If _DoubleClic AndAlso _EmpecherDevelopperReduireDoubleClic Then
            e.Cancel = True
        End If

        MyBase.OnBeforeCollapse(e)
    End Sub

    Protected Overloads Overrides Sub OnBeforeExpand(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        ' While the flag is set, both expand and collapse are cancelled, so a double click leaves
        ' the node as it was.
        If _DoubleClic AndAlso _EmpecherDevelopperReduireDoubleClic Then
            e.Cancel = True
        End If

        If _DevelopperNoeudReduireAutresNoeuds AndAlso e.Node.Parent Is Nothing Then
            ' Other roots are closed before the base raises the event, so at most one root stays
            ' open through this path.
            For n As Integer = 0 To Me.Nodes.Count - 1
                If Me.Nodes.Item(n).GetHashCode <> e.Node.GetHashCode Then
                    If Me.Nodes.Item(n).IsExpanded Then Me.Nodes.Item(n).Collapse()
                End If
            Next
        End If

        MyBase.OnBeforeExpand(e)
    End Sub

    Protected Overloads Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Clicks >= 2 Then
            _DoubleClic = True
        Else
            _DoubleClic = False
        End If

        MyBase.OnMouseDown(e)
    End Sub

    Protected Overloads Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The tree has reacted to the double click by now: later expands and collapses go through.
        _DoubleClic = False
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overloads Overrides Sub OnNodeMouseClick(ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        ' A right click makes the clicked node the selection, so that code reacting to that click
        ' finds that node in SelectedNode.
        If e.Button = MouseButtons.Right Then
            SelectedNode = e.Node
        End If
        MyBase.OnNodeMouseClick(e)
    End Sub

    Protected Overloads Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If SelectedNode IsNot Nothing Then
            ' System highlight colours keep the selection visible after focus has left the
            ' control, until the next selection resets them.
            SelectedNode.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Highlight)
            SelectedNode.ForeColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.HighlightText)
            _NoeudPrecedentSelectionne = SelectedNode
        End If
        MyBase.OnValidating(e)
    End Sub
End Class
End Namespace
