''' <summary>
''' Undoes the explorer side of a shape add: the shape node is removed on undo and put back under
''' the same parent at the same index on redo, as a page node that was added. Each Do flips the
''' state and hands the unit back to the undo manager.
''' </summary>
Public Class ShapeAddDeleteUndoUnit
    Inherits PageAddDeleteUndoUnit

    ''' <param name="shapeNode">The shape node that was just added.</param>
    Public Sub New(shapeNode As TreeNode)
        MyBase.New(shapeNode, True)
    End Sub

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Add shape"
        End Get
    End Property

    Public Overrides ReadOnly Property UnitTypeCLSID As String
        Get
            Return "{7A4C2E16-2B0D-4D64-9C0B-5B3E8C1F2A77}"
        End Get
    End Property

End Class
