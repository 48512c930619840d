' Stand-in for the CylaTia host's wizard framework (CylaTia.Forms), which cannot be had here:
' only what the plug-in calls, and the calls by which the host shows and drives the pages.

Namespace CylaTia.Forms

    ''' <summary>
    ''' Names the icons of a wizard source, embedded beside its type in its assembly.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class IconAttribute
        Inherits Attribute

        Public Property SmallIconName As String
        Public Property LargeIconName As String
    End Class

    ''' <summary>
    ''' One page of a Wizard.
    ''' </summary>
    Public Class WizardPage
        Inherits UserControl

        Private ReadOnly _ErrorFeedback As New ErrorProvider

        Public Overridable ReadOnly Property Title As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property Description As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' The wizard that shows this page.
        ''' </summary>
        Public Property Wizard As Wizard

        ''' <summary>
        ''' The messages that the last check of the page left beside its controls.
        ''' </summary>
        Public ReadOnly Property ErrorFeedback As ErrorProvider
            Get
                Return _ErrorFeedback
            End Get
        End Property

        Protected Overridable Function ValidatePage() As Boolean
            Return True
        End Function

        Public Overridable Sub OnPageAdvance()
        End Sub

        ''' <summary>
        ''' Shows the message beside the control, under any message already shown there in the
        ''' same check.
        ''' </summary>
        Protected Sub ProvideErrorFeedback(ByVal Control As Control, ByVal Message As String)
            Dim Shown As String = _ErrorFeedback.GetError(Control)
            If Shown.Length > 0 Then Message = Shown & Environment.NewLine & Message
            _ErrorFeedback.SetError(Control, Message)
        End Sub

        Friend Function CheckPage() As Boolean
            _ErrorFeedback.Clear()
            Return ValidatePage()
        End Function
    End Class

    ''' <summary>
    ''' Shows its pages one at a time under a header of the page's Title and Description.
    ''' </summary>
    Public Class Wizard
        Inherits Form

        Private ReadOnly _Pages As List(Of WizardPage)
        Private ReadOnly _Context As Object
        Private PageIndex As Integer
        Private ReadOnly Header As New Label With {.Dock = DockStyle.Top, .Height = 48, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
        Private ReadOnly PageHost As New Panel With {.Dock = DockStyle.Fill}
        Private ReadOnly BackButton As New Button With {.Text = "< Back"}
        Private ReadOnly NextButton As New Button With {.Text = "Next >"}
        Private ReadOnly CancelWizardButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

        Public Sub New(ByVal Pages As List(Of WizardPage), ByVal Context As Object)
            _Pages = Pages
            _Context = Context
            Size = New Size(560, 320)
            Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            Buttons.Controls.AddRange(New Control() {CancelWizardButton, NextButton, BackButton})
            Controls.AddRange(New Control() {PageHost, Header, Buttons})
            CancelButton = CancelWizardButton
            AddHandler BackButton.Click, Sub() ShowPage(PageIndex - 1)
            AddHandler NextButton.Click, Sub() MoveNext()
            For Each Page As WizardPage In Pages
                Page.Wizard = Me
                Page.Dock = DockStyle.Fill
            Next
            ShowPage(0)
        End Sub

        Public ReadOnly Property Context As Object
            Get
                Return _Context
            End Get
        End Property

        Private ReadOnly Property CurrentPage As WizardPage
            Get
                Return _Pages(PageIndex)
            End Get
        End Property

        Private Sub ShowPage(ByVal Index As Integer)
            PageIndex = Index
            PageHost.Controls.Clear()
            PageHost.Controls.Add(CurrentPage)
            Header.Text = CurrentPage.Title & Environment.NewLine & CurrentPage.Description
            BackButton.Enabled = Index > 0
            NextButton.Text = If(Index = _Pages.Count - 1, "Finish", "Next >")
        End Sub

        ''' <summary>
        ''' What Next (or Finish) does: the page is checked, and only when it passes is it told
        ''' that it is left. Returns whether the wizard went on.
        ''' </summary>
        Public Function MoveNext() As Boolean
            If Not CurrentPage.CheckPage() Then Return False
            CurrentPage.OnPageAdvance()
            If PageIndex = _Pages.Count - 1 Then
                DialogResult = DialogResult.OK
                Close()
            Else
                ShowPage(PageIndex + 1)
            End If
            Return True
        End Function
    End Class

End Namespace
