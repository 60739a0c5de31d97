''' <summary>
''' The add-in's globals, as VSTO generates them beside ThisAddIn: the running add-in and the
''' factory it was made with. ThisAddIn's constructor and Initialize set them.
''' </summary>
Friend NotInheritable Class Globals

    Private Sub New()
    End Sub

    Private Shared _ThisAddIn As ThisAddIn
    Private Shared _factory As Global.Microsoft.Office.Tools.Factory

    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As ThisAddIn)
            _ThisAddIn = value
        End Set
    End Property

    Friend Shared Property Factory() As Global.Microsoft.Office.Tools.Factory
        Get
            Return _factory
        End Get
        Set(ByVal value As Global.Microsoft.Office.Tools.Factory)
            _factory = value
        End Set
    End Property

End Class
