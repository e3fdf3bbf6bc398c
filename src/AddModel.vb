''' <summary>
''' The pick-mode window that fills CreateMeshBuffer with a model for the next left click.
''' </summary>
Public Class AddModel
    Inherits System.Windows.Forms.Form
End Class
