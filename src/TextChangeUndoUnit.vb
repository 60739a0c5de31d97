Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' Undoes a change of a node's text. The unit is made before the text changes, so it keeps the
''' text as it was then; each Do swaps that text with the node's current one, so undo puts back
''' the old text and redo the text it had before that undo. Do hands the unit back to the undo
''' manager.
''' </summary>
Public Class TextChangeUndoUnit
    Implements Visio.IVBUndoUnit

    Private ReadOnly _node As TreeNode
    ' The text the node is to get on the next Do.
    Private _otherText As String

    ''' <param name="node">The node whose text is about to change.</param>
    Public Sub New(node As TreeNode)
        _node = node
        _otherText = node.Text
    End Sub

    Public ReadOnly Property Description As String Implements Visio.IVBUndoUnit.Description
        Get
            Return "Change text"
        End Get
    End Property

    <CLSCompliant(False)> _
    Public Sub [Do](pMgr As Visio.IVBUndoManager) Implements Visio.IVBUndoUnit.Do
        RunOnTree(_node.TreeView, Sub()
                                      Dim currentText As String = _node.Text
                                      _node.Text = _otherText
                                      _otherText = currentText
                                  End Sub)
        If pMgr IsNot Nothing Then
            pMgr.Add(Me)
        End If
    End Sub

    Public Sub OnNextAdd() Implements Visio.IVBUndoUnit.OnNextAdd
        ' Visio only notifies here that another unit was added after this one; nothing in the
        ' explorer depends on it.
    End Sub

    Public ReadOnly Property UnitSize As Integer Implements Visio.IVBUndoUnit.UnitSize
        Get
            Return (_node.Text.Length + _otherText.Length) * 2 + 32
        End Get
    End Property

    Public ReadOnly Property UnitTypeCLSID As String Implements Visio.IVBUndoUnit.UnitTypeCLSID
        Get
            Return "{76BFB4DD-ED4B-4D3B-8D1B-EEFE5845A36D}"
        End Get
    End Property

    Public ReadOnly Property UnitTypeLong As Integer Implements Visio.IVBUndoUnit.UnitTypeLong
        Get
            Return 0
        End Get
    End Property

End Class
