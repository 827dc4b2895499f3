Public Class WizardDialogBase

    ''' <summary>
    ''' Does the post OK check and close the dialog
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnOkClicked()
        ' The dialog closes only here. An override that validates should call the base only on
        ' valid input to keep the dialog open otherwise.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes the dialog
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnCancelClicked()
        ' Callers treat anything but OK as cancel. WebInstaller then leaves the connection strings
        ' as they were.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Calls the OK click event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        OnOkClicked()
    End Sub

    ''' <summary>
    ''' Calls the cancel clicked method
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        OnCancelClicked()
    End Sub


    ''' <summary>
    ''' Gets or sets the header text
    ''' </summary>
    ''' <value>The header text.</value>
    ''' <returns>The text of the header label</returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Category("Appearance"), System.ComponentModel.Browsable(True), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), System.ComponentModel.Description("Gets or Sets the Header Text")> _
   Public Property HeaderText() As String
        Get
            Return Me.lblHeaderText.Text
        End Get
        Set(ByVal value As String)
            Me.lblHeaderText.Text = value

        End Set

    End Property

End Class
