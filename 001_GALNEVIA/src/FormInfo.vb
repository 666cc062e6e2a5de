''' <summary>The settings dialog's warning box: a text, an optional list, [Yes]/[Ok] and [Cancel].</summary>
Friend Class FormInfo
    Inherits System.Windows.Forms.Form

    Private ReadOnly TextBoxInfo As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly ListBoxInfo As New ListBox With {.Dock = DockStyle.Bottom, .Height = 80}
    Private ReadOnly ButtonOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
    Private ReadOnly ButtonCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}

    Public Sub New()
        Dim panelButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        panelButtons.Controls.Add(ButtonOk)
        panelButtons.Controls.Add(ButtonCancel)
        Controls.Add(TextBoxInfo)
        Controls.Add(ListBoxInfo)
        Controls.Add(panelButtons)
        AcceptButton = ButtonOk : CancelButton = ButtonCancel
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(520, 300)
    End Sub

    Public Property Info As String
        Get
            Return TextBoxInfo.Text
        End Get
        Set(value As String)
            TextBoxInfo.Text = value
        End Set
    End Property

    ''' <summary>The text can't be edited while Lock is set.</summary>
    Public Property Lock As Boolean
        Get
            Return TextBoxInfo.ReadOnly
        End Get
        Set(value As Boolean)
            TextBoxInfo.ReadOnly = value
        End Set
    End Property

    Public Property ListVisible As Boolean
        Get
            Return ListBoxInfo.Visible
        End Get
        Set(value As Boolean)
            ListBoxInfo.Visible = value
        End Set
    End Property

    Public Property OkVisible As Boolean
        Get
            Return ButtonOk.Visible
        End Get
        Set(value As Boolean)
            ButtonOk.Visible = value
        End Set
    End Property

    ''' <summary>True when the dialog was closed with [Ok].</summary>
    Public ReadOnly Property Ok As Boolean
        Get
            Return DialogResult = DialogResult.OK
        End Get
    End Property

    ''' <summary>The [Ok] button doubles as [Yes].</summary>
    Public ReadOnly Property Yes As Boolean
        Get
            Return Ok
        End Get
    End Property
End Class
