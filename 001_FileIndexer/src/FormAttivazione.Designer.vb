Partial Class FormAttivazione

    Private ReadOnly txtCodice As New TextBox()
    Private ReadOnly btnAttiva As New Button()
    Private ReadOnly lblErrore As New Label()

End Class
