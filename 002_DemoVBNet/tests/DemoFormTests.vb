Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports DemoFormRecognition.Tests
Imports DemoVBNet.SmartOcrSdk.SmartOcrSdkExports
Imports Xunit

''' <summary>
''' Drives one DemoForm per test by calling its button handlers and reading its controls through
''' FormDriver; xUnit builds a new instance for each test and calls Dispose after it, so every test
''' starts with a fresh form.
''' </summary>
Public Class DemoFormTests
	Implements IDisposable

	Private ReadOnly m_strModulePath As String = Path.GetDirectoryName(Application.ExecutablePath)
	Private ReadOnly m_strImagesPath As String = Path.Combine(m_strModulePath, "Test_Images")
	Private ReadOnly m_strSample As String = Path.Combine(m_strImagesPath, "sample.png")
	Private ReadOnly m_strSecond As String = Path.Combine(m_strImagesPath, "second.bmp")
	Private ReadOnly m_Form As DemoForm

	Public Sub New()
		' a second page beside the shipped sample, listed after it (bmp after png)
		FormDriver.RenderText(m_strSecond, ImageFormat.Bmp, "Second Page Here", "More Words")
		' The second image is written before the form is created, so the form's load step finds
		' two pages: sample.png first, then second.bmp.
		m_Form = New DemoForm()
		m_Form.Show()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Close runs before File.Delete so the form and engine let go of the second image before
		' it is removed.
		m_Form.Close()
		m_Form.Dispose()
		File.Delete(m_strSecond)
		' Deletes every export, whatever its extension, so a later test's Save cannot read text
		' left behind by an earlier test.
		For Each strFile As String In Directory.GetFiles(m_strModulePath, "ExportedFile.*")
			File.Delete(strFile)
		Next
	End Sub

	Private Function Control(Of T)(ByVal strName As String) As T
		Return FormDriver.Field(Of T)(m_Form, strName)
	End Function

	' Clicks a recognize button and lets the window work until the recognition has ended;
	' returns the highest value the progress bar showed.
	Private Function Recognize(ByVal strHandler As String) As Integer
		FormDriver.Click(m_Form, strHandler)
		Return FormDriver.PumpUntil(Function() Not FormDriver.Field(Of Boolean)(m_Form, "m_bActiveRecognition"), Control(Of ProgressBar)("prgRecognition"))
	End Function

	' Saves in the format of that combo box index; returns the messages and the exported file's text.
	Private Function Save(ByVal nFormat As Integer, ByRef strText As String) As List(Of String)
		Control(Of ComboBox)("cbOutputFormats").SelectedIndex = nFormat
		Dim messages As List(Of String) = FormDriver.Click(m_Form, "btnSave_Click")
		' The extension list must follow the order of cbOutputFormats' items. For example, index 4
		' gives ".txt", so the text is read from ExportedFile.txt in the executable's folder.
		Dim strExtension As String = New String() {".rtf", ".doc", ".pdf", ".html", ".txt"}(nFormat)
		Dim strFile As String = Path.Combine(m_strModulePath, "ExportedFile" & strExtension)
		' strText comes back as Nothing when no file was written, for instance after a failed
		' save.
		strText = If(File.Exists(strFile), File.ReadAllText(strFile), Nothing)
		Return messages
	End Function

	<Fact>
	Public Sub Start_ThroughMyApplication_InitialisesEngineAndShowsPdf()
		' MyApplication is created through Activator with non-public access allowed, so startup
		' runs the same way as in the real program.
		Dim app As Object = Activator.CreateInstance(GetType(DemoForm).Assembly.GetType("DemoVBNet.My.MyApplication"), True)
		Dim strFormat As String = Nothing
		Dim closer As New Timer With {.Interval = 200}
		' Polls every 200 ms for a DemoForm other than the test's own form. It records the output
		' format chosen at startup, then closes that form so app.Run can return.
		AddHandler closer.Tick, Sub()
									Dim shown As DemoForm = Application.OpenForms.OfType(Of DemoForm)().FirstOrDefault(Function(f) f IsNot m_Form)
									If shown IsNot Nothing Then
										closer.Stop()
										strFormat = FormDriver.Field(Of ComboBox)(shown, "cbOutputFormats").Text
										shown.Close()
									End If
								End Sub

		Dim messages As List(Of String) = FormDriver.Run(Sub()
															 closer.Start()
															 app.Run(New String() {})
														 End Sub)

		closer.Dispose()
		' An empty list means startup showed no messages.
		Assert.Empty(messages)
		Assert.Equal("PDF", strFormat)
	End Sub

	<Fact>
	Public Sub Load_ListsTestImagesAndPreviewsFirst()
		Assert.Empty(FormDriver.Click(m_Form, "btnLoad_Click"))

		Dim list As ListBox = Control(Of ListBox)("lstLoadedImages")
		Assert.Equal(New String() {m_strSample, m_strSecond}, list.Items.Cast(Of String)().ToArray())
		Assert.Equal(0, list.SelectedIndex)
		' The two pages have different sizes, 600x230 and 600x160, so the preview's image size
		' shows which page is displayed.
		Assert.Equal(New Size(600, 230), Control(Of PictureBox)("pbPreview").Image.Size)
	End Sub

	<Fact>
	Public Sub Preview_ShowsSelectedImage()
		FormDriver.Click(m_Form, "btnLoad_Click")

		Control(Of ListBox)("lstLoadedImages").SelectedIndex = 1

		Assert.Equal(New Size(600, 160), Control(Of PictureBox)("pbPreview").Image.Size)
	End Sub

	<Fact>
	Public Sub RecognizeSelected_RecognizesOnlyThatPage()
		Dim strText As String = Nothing
		FormDriver.Click(m_Form, "btnLoad_Click")
		Control(Of ListBox)("lstLoadedImages").SelectedIndex = 1

		' A peak above zero proves progress was reported. The check on the next line proves the
		' bar was reset to 0 afterwards.
		Assert.True(Recognize("btnRecognizeSelected_Click") > 0)

		Assert.Equal(0, Control(Of ProgressBar)("prgRecognition").Value)
		Save(4, strText)
		Assert.Contains("Second Page Here", strText)
		' The phrase is from the first page and must be missing when only the second page was
		' recognized.
		Assert.DoesNotContain("quick brown", strText)
	End Sub

	<Fact>
	Public Sub RecognizeAll_RecognizesEveryPage()
		Dim strText As String = Nothing
		FormDriver.Click(m_Form, "btnLoad_Click")

		Assert.True(Recognize("btnRecognize_Click") > 0)

		Assert.Equal(0, Control(Of ProgressBar)("prgRecognition").Value)
		Save(4, strText)
		Assert.Contains("The quick brown fox", strText)
		Assert.Contains("Second Page Here", strText)
	End Sub

	<Fact>
	Public Sub Cancel_StopsAtNextProgressEvent()
		Dim strText As String = Nothing
		Dim bar As ProgressBar = Control(Of ProgressBar)("prgRecognition")
		FormDriver.Click(m_Form, "btnLoad_Click")
		FormDriver.Click(m_Form, "btnRecognize_Click")
		' Save and Load do nothing while a recognition runs
		Assert.Empty(FormDriver.Click(m_Form, "btnSave_Click"))
		' A second Load during recognition must leave the two-page list as it is.
		FormDriver.Click(m_Form, "btnLoad_Click")
		Assert.Equal(2, Control(Of ListBox)("lstLoadedImages").Items.Count)

		' past the first of the two pages
		FormDriver.PumpUntil(Function() bar.Value > 50, bar)
		FormDriver.Click(m_Form, "btnCancel_Click")
		FormDriver.PumpUntil(Function() Not FormDriver.Field(Of Boolean)(m_Form, "m_bActiveRecognition"), bar)

		Save(4, strText)
		' The first page's text must be kept while the cancelled second page's text is missing.
		Assert.Contains("The quick brown fox", strText)
		Assert.DoesNotContain("Second Page", strText)
	End Sub

	<Fact>
	Public Sub Save_ExportsRecognizedPageInEachFormat()
		Dim strText As String = Nothing
		FormDriver.Click(m_Form, "btnLoad_Click")
		' After Load, index 0 is selected, so only the first page is recognized.
		Recognize("btnRecognizeSelected_Click")

		For nFormat As Integer = 0 To 4
			Dim messages As List(Of String) = Save(nFormat, strText)
			Assert.StartsWith("The file is successfully saved to: ", Assert.Single(messages))
			' Index 2 is PDF. Its words are not stored as plain text, so only the file header is
			' checked.
			If nFormat = 2 Then
				Assert.StartsWith("%PDF", strText)
			Else
				For Each strWord As String In New String() {"quick", "brown", "lazy"}
					Assert.Contains(strWord, strText)
				Next
			End If
		Next
	End Sub

	<Fact>
	Public Sub Close_ReleasesEngine()
		FormDriver.Click(m_Form, "btnLoad_Click")

		m_Form.Close()

		' The test treats -1 from this engine call as proof that the engine has been released.
		Assert.Equal(-1, OCR_GetRegionCountInPage(0))
	End Sub

	<Fact>
	Public Sub Close_DuringRecognition_StopsItThenReleasesEngine()
		FormDriver.Click(m_Form, "btnLoad_Click")
		FormDriver.Click(m_Form, "btnRecognize_Click")

		m_Form.Close()

		' Close must return only after the running recognition has stopped. Only then is the
		' engine released.
		Assert.False(FormDriver.Field(Of Boolean)(m_Form, "m_bActiveRecognition"))
		Assert.Equal(-1, OCR_GetRegionCountInPage(0))
	End Sub

	<Fact>
	Public Sub NoImagesOrNothingRecognized_ShowMessages()
		Dim strText As String = Nothing
		' Saving before anything is loaded or recognized must give a single failure message.
		Assert.StartsWith("Failed to save.", Assert.Single(Save(2, strText)))

		Directory.Move(m_strImagesPath, m_strImagesPath & ".off")
		Try
			Assert.StartsWith("Could not find the test images.", Assert.Single(FormDriver.Click(m_Form, "btnLoad_Click")))
		Finally
			' The folder is moved back in Finally, so a failed assert cannot leave the images
			' hidden from later tests.
			Directory.Move(m_strImagesPath & ".off", m_strImagesPath)
		End Try
	End Sub

End Class
