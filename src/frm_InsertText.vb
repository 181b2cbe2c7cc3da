''' <summary>
''' Asks for a text and where it goes in each selected cell, then hands both to oXL_appendtext.
''' </summary>
Public Class frm_InsertText
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtText As System.Windows.Forms.TextBox
    Friend WithEvents optBeginning As System.Windows.Forms.RadioButton
    Friend WithEvents optEnd As System.Windows.Forms.RadioButton
    Friend WithEvents optMiddle As System.Windows.Forms.RadioButton
    Friend WithEvents optAfter As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' Read only when optAfter is checked; its text is ignored for the other three choices.
    ''' </summary>
    Friend WithEvents txtPosition As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.txtText = New System.Windows.Forms.TextBox
        Me.optBeginning = New System.Windows.Forms.RadioButton
        Me.optEnd = New System.Windows.Forms.RadioButton
        Me.optMiddle = New System.Windows.Forms.RadioButton
        Me.optAfter = New System.Windows.Forms.RadioButton
        Me.txtPosition = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'txtText
        '
        Me.txtText.Location = New System.Drawing.Point(12, 12)
        Me.txtText.Name = "txtText"
        Me.txtText.Size = New System.Drawing.Size(260, 20)
        Me.txtText.TabIndex = 0
        '
        'optBeginning
        '
        Me.optBeginning.Checked = True
        Me.optBeginning.Location = New System.Drawing.Point(12, 40)
        Me.optBeginning.Name = "optBeginning"
        Me.optBeginning.Size = New System.Drawing.Size(160, 20)
        Me.optBeginning.TabIndex = 1
        Me.optBeginning.TabStop = True
        Me.optBeginning.Text = "At the beginning"
        '
        'optEnd
        '
        Me.optEnd.Location = New System.Drawing.Point(12, 64)
        Me.optEnd.Name = "optEnd"
        Me.optEnd.Size = New System.Drawing.Size(160, 20)
        Me.optEnd.TabIndex = 2
        Me.optEnd.Text = "At the end"
        '
        'optMiddle
        '
        Me.optMiddle.Location = New System.Drawing.Point(12, 88)
        Me.optMiddle.Name = "optMiddle"
        Me.optMiddle.Size = New System.Drawing.Size(160, 20)
        Me.optMiddle.TabIndex = 3
        Me.optMiddle.Text = "In the middle"
        '
        'optAfter
        '
        Me.optAfter.Location = New System.Drawing.Point(12, 112)
        Me.optAfter.Name = "optAfter"
        Me.optAfter.Size = New System.Drawing.Size(160, 20)
        Me.optAfter.TabIndex = 4
        Me.optAfter.Text = "After N characters"
        '
        'txtPosition
        '
        Me.txtPosition.Location = New System.Drawing.Point(180, 112)
        Me.txtPosition.Name = "txtPosition"
        Me.txtPosition.Size = New System.Drawing.Size(50, 20)
        Me.txtPosition.TabIndex = 5
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(116, 144)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(197, 144)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        '
        'frm_InsertText
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(284, 179)
        Me.Controls.Add(Me.txtText)
        Me.Controls.Add(Me.optBeginning)
        Me.Controls.Add(Me.optEnd)
        Me.Controls.Add(Me.optMiddle)
        Me.Controls.Add(Me.optAfter)
        Me.Controls.Add(Me.txtPosition)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_InsertText"
        Me.Text = "Insert Text"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' oXL_appendtext reads 0 as the beginning, -2 as the end, -1 as the middle and any other
        ' number as the count of characters to insert after.
        Dim pos As Integer = 0
        If optEnd.Checked Then pos = -2
        If optMiddle.Checked Then pos = -1
        ' Val reads only the leading number, so "3abc" gives 3, and text with no leading number
        ' gives 0, which oXL_appendtext then reads as the beginning; a typed -1 or -2 likewise
        ' selects the middle or the end.
        If optAfter.Checked Then pos = Val(txtPosition.Text)
        ThisAddIn.oXL_appendtext(txtText.Text, pos)
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
