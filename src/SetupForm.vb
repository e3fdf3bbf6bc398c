''' <summary>
''' The setup window: it fills EngineSettings, starts a new game or continues a saved one.
''' </summary>
Public Class SetupForm
    Inherits System.Windows.Forms.Form
End Class
