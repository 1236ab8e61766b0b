Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace TelroVik.Configuration
    ''' <summary>
    ''' Implements a TypeEditor for the PasswordTypeConverter.
    ''' </summary>
    Public Class PasswordTypeEditor
        Inherits UITypeEditor

        ' _EditForm : PasswordEditForm
        ' Contains the edit form.
        Private _EditForm As PasswordEditForm

        ''' <summary>
        ''' Instantiates a new PasswordTypeEditor.
        ''' </summary>
        Public Sub New()
            ' Instantiate the edit form when created.
            Me._EditForm = New PasswordEditForm()
        End Sub

        ''' <summary>
        ''' Returns a Modal EditorStyle.
        ''' </summary>
        Public Overrides Function GetEditStyle(ByVal Context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            ' Use a shown dialog.
            Return UITypeEditorEditStyle.Modal
        End Function

        ''' <summary>
        ''' Edits the given value using the given form.
        ''' </summary>
        ''' <param name="Context">Stores property information.</param>
        ''' <param name="Provider">Provides editing service information.</param>
        ''' <param name="Value">The value to edit.</param>
        Public Overrides Function EditValue(ByVal Context As System.ComponentModel.ITypeDescriptorContext, ByVal Provider As System.IServiceProvider, ByVal Value As Object) As Object
            ' Load the password into the dialog.
            Me._EditForm.Password = TryCast(Value, String)

            ' Show the password dialog, grab the editor service.
            Dim Service As IWindowsFormsEditorService = _
                TryCast(Provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            ' If the OK button was clicked, accept the new password.
            ' Otherwise, keep the original value.
            If Service.ShowDialog(Me._EditForm) <> DialogResult.OK Then
                ' Cancel returns the original value object untouched, so the grid sees no change.
                Return Value
            Else
                ' The text is returned as typed. The editor creates one form and reuses it for
                ' every edit, and a value that is not a String shows as an empty box.
                Return Me._EditForm.Password
            End If

        End Function
    End Class
End Namespace
