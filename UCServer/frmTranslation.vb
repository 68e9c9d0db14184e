''' <summary>
''' The translator's window, shown only in translator mode (Language\Debug, -Translator,
''' -CreateDictionary or language TEST): each phrase the server translates, with its context.
''' </summary>
Friend Class frmTranslation
	Inherits Form

	Friend lblApplication As New Label
	Friend lblLanguage As New Label
	Friend lstPhrases As New ListView
	Friend oTranslation As Translation = Nothing
	Private mrCreated As New Threading.ManualResetEvent(False)

	Public Sub New()
		Text = "Translation"
		Width = 600
		Height = 400
		lblApplication.SetBounds(8, 8, 280, 20)
		lblLanguage.SetBounds(300, 8, 280, 20)
		lstPhrases.SetBounds(8, 32, 568, 320)
		lstPhrases.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
		lstPhrases.View = View.Details
		lstPhrases.Columns.Add("Context", 120)
		lstPhrases.Columns.Add("Phrase", 220)
		lstPhrases.Columns.Add("Translation", 220)
		Controls.AddRange(New Control() {lblApplication, lblLanguage, lstPhrases})
	End Sub

	'The server's threads run no message loop: the window runs its own, on a thread of its own
	Public Shadows Sub Show()
		Dim oThread As New Threading.Thread(AddressOf RunWindow)
		oThread.SetApartmentState(Threading.ApartmentState.STA)
		oThread.IsBackground = True
		oThread.Start()
		mrCreated.WaitOne()
	End Sub

	Private Sub RunWindow()
		On Error GoTo ErrorHandler
		Application.Run(Me)
		Exit Sub
ErrorHandler:
		DealError(Err.Description & "  @  frmTranslation.RunWindow")
		mrCreated.Set()
	End Sub

	Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
		MyBase.OnHandleCreated(e)
		mrCreated.Set()
	End Sub

	Public Sub AddPhrase(ByVal sContext As String, ByVal sOld As String, ByVal sNew As String)
		If InvokeRequired Then
			BeginInvoke(New Action(Of String, String, String)(AddressOf AddPhrase), sContext, sOld, sNew)
			Exit Sub
		End If
		lstPhrases.Items.Insert(0, New ListViewItem(New String() {sContext, sOld, sNew}))
	End Sub
End Class
