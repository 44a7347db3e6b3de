' Dialog titled "Production setup" that keeps a cp_RhCAM object and an owner window handle,
' filling ComboBox1 with foot-side names when constructed.
Namespace drabeTia
Partial Friend Class wf_RhCAM
    Private _RhCAM As cp_RhCAM
    Friend ReadOnly Property RhCAM() As cp_RhCAM
        Get
            Return _RhCAM
        End Get
    End Property

    Private _OwnerWindow As IntPtr
    Private _IsUpdating As Boolean = True

    Friend Sub New(ivOwnerWindow As IntPtr, ivRhCAM As cp_RhCAM)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SuspendLayout()
        Try
            ' A null argument throws into the Catch below, which only logs, so the form is still
            ' created with its fields left unset.
            If ivOwnerWindow = Nothing Then Throw New Exception($"Argument '{NameOf(ivOwnerWindow)}'=Nothing")
            If ivRhCAM Is Nothing Then Throw New Exception($"Argument '{NameOf(ivRhCAM)}'=Nothing")

            _OwnerWindow = ivOwnerWindow
            _RhCAM = ivRhCAM
            Me.Text = "Production setup"
            Dim lsFootSide() = System.Enum.GetNames(GetType([lib].rhino.net.eFootSide))
            ' Starting at 1 leaves the first name returned by GetNames out of the list.
            For i As Integer = 1 To lsFootSide.Length - 1
                Me.ComboBox1.Items.Add(lsFootSide(i))
            Next

        Catch ex As Exception : MyPlugin.LogEvent(ex.Message, ".ctor")
        End Try
        ' ResumeLayout sits after the Try block, so layout resumes even when validation fails.
        Me.ResumeLayout()
    End Sub

    Private Sub Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.DialogResult = DialogResult.None
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

    End Sub

End Class
End Namespace
