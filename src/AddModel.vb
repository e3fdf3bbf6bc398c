Imports MTV3D65

''' <summary>
''' The pick-mode window (Q) that fills CreateMeshBuffer with an .x model for the next left
''' click. OK sets bInBuffer; cancel leaves the buffer empty. Either way the engine runs again.
''' </summary>
Public Class AddModel
    Inherits System.Windows.Forms.Form

#Region "Controls"
    Friend WithEvents txtFile As New TextBox With {.Text = "models\"}
    Friend WithEvents txtOffset As New TextBox With {.Text = "0 0 0"}          ' x y z added to the picked point
    Friend WithEvents txtRotation As New TextBox With {.Text = "0 0 0"}        ' degrees
    Friend WithEvents txtScale As New TextBox With {.Text = "1 1 1"}
    Friend WithEvents chkPhysics As New CheckBox With {.Text = "Physics"}
    Friend WithEvents chkOnLand As New CheckBox With {.Text = "On land"}
    Friend WithEvents cboColorKey As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
#End Region

    Public Sub New()
        Dim iRow As Integer
        Dim ctlRow As Control() = {txtFile, txtOffset, txtRotation, txtScale, cboColorKey}
        Dim szRow As String() = {"Model file (.x)", "Offset x y z", "Rotation x y z", "Scale x y z", "Colour key"}
        Me.Text = "Add model"
        Me.ClientSize = New System.Drawing.Size(360, 250)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        For iRow = 0 To ctlRow.Length - 1
            Me.Controls.Add(New Label With {.Text = szRow(iRow), .Left = 10, .Top = 13 + iRow * 30, .Width = 110})
            ctlRow(iRow).SetBounds(120, 10 + iRow * 30, 230, 24)
        Next
        chkPhysics.SetBounds(120, 160, 110, 24)
        chkOnLand.SetBounds(240, 160, 110, 24)
        btnOK.SetBounds(120, 210, 110, 28)
        btnCancel.SetBounds(240, 210, 110, 28)
        Me.Controls.AddRange(ctlRow)
        Me.Controls.AddRange(New Control() {chkPhysics, chkOnLand, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        cboColorKey.Items.AddRange([Enum].GetNames(GetType(CONST_TV_COLORKEY)))
        cboColorKey.SelectedIndex = 0
    End Sub

    ''' <summary>Reads three numbers from the box into vVector; False when it does not hold three numbers.</summary>
    Private Function AddModel_Vector(ByVal txtBox As TextBox, ByRef vVector As TV_3DVECTOR) As Boolean
        Dim szPart() As String = txtBox.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim sngPart(2) As Single
        If szPart.Length <> 3 Then Return False
        For iPart As Integer = 0 To 2
            If Not Single.TryParse(szPart(iPart), sngPart(iPart)) Then Return False
        Next
        vVector = UpgradeSupport.TV3D65TVGlobals_definst.Vector(sngPart(0), sngPart(1), sngPart(2))
        Return True
    End Function

    ' The window stays open until the three boxes hold numbers.
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Dim vOffset, vRotation, vScale As TV_3DVECTOR
        If Not (AddModel_Vector(txtOffset, vOffset) AndAlso AddModel_Vector(txtRotation, vRotation) AndAlso AddModel_Vector(txtScale, vScale)) Then Exit Sub
        With CreateMeshBuffer
            .FileName = txtFile.Text
            .Posisition = vOffset
            .Rotation = vRotation
            .Scale = vScale
            .CreatePhysics = chkPhysics.Checked
            .CreateOnLand = chkOnLand.Checked
            .ColorKey1 = CType([Enum].Parse(GetType(CONST_TV_COLORKEY), cboColorKey.Text), CONST_TV_COLORKEY)
            .bInBuffer = True
        End With
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ' The engine was stopped when this window opened.
    Private Sub AddModel_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        bEnableEngine = True
    End Sub

End Class
