''' <summary>The settings dialog's message box: a title, a text, [Ok] and an optional [Cancel].</summary>
Friend Class FormMsgBox
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Protected so that FormInfo's Lock can switch ReadOnly. The text starts read-only.
    ''' </summary>
    Protected ReadOnly TextBoxInfo As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
    ''' <summary>
    ''' Its DialogResult of OK closes a modal dialog and sets the form's DialogResult, which Ok
    ''' reads.
    ''' </summary>
    Protected ReadOnly ButtonOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
    Private ReadOnly ButtonCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}

    Public Sub New()
        Dim panelButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        panelButtons.Controls.Add(ButtonOk)
        panelButtons.Controls.Add(ButtonCancel)
        ' The filling text box is added before the bottom panel, so docking lays it out last and
        ' it takes only the space above the buttons.
        Controls.Add(TextBoxInfo)
        Controls.Add(panelButtons)
        AcceptButton = ButtonOk : CancelButton = ButtonCancel
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(480, 240)
    End Sub

    ''' <summary>
    ''' Maps to the form's caption text.
    ''' </summary>
    Public Property Title As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property

    Public Property Info As String
        Get
            Return TextBoxInfo.Text
        End Get
        Set(value As String)
            TextBoxInfo.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Hiding Cancel leaves a one-button box.
    ''' </summary>
    Public Property CancelVisible As Boolean
        Get
            Return ButtonCancel.Visible
        End Get
        Set(value As Boolean)
            ButtonCancel.Visible = value
        End Set
    End Property

    ''' <summary>True when the dialog was closed with [Ok].</summary>
    Public ReadOnly Property Ok As Boolean
        Get
            ' FormInfo's Yes returns this same value.
            Return DialogResult = DialogResult.OK
        End Get
    End Property
End Class
