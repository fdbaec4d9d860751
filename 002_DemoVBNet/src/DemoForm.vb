' Runs a demo front end for an OCR engine: the constructor initializes the engine, Load adds each
' matching image from a Test_Images folder beside the executable as an engine page and lists it,
' and the recognize buttons run page or document recognition on a worker thread. The engine
' reports progress through OcrProgressCallback, which sends bar updates to the UI thread through
' m_UpdateProgress and turns the cancel flag into its return value. m_bActiveRecognition is set on
' the UI thread before a worker starts and is cleared by the worker when it ends. While it is set,
' loading, recognizing and saving do nothing. Closing waits for the worker, then releases the
' engine.
Imports DemoVBNet.SmartOcrSdk.SmartOcrSdkExports
Imports System.Threading
Imports System.IO

Public Class DemoForm

	''' <summary>
	''' Control.Invoke needs a delegate to run UpdateProgressSafe on the UI thread, because the
	''' progress callback and the thread procedures run on the worker thread.
	''' </summary>
	Private Delegate Sub UpdateProgressDelegate(ByVal value As Integer)
	Private m_UpdateProgress As UpdateProgressDelegate

	''' <summary>
	''' Set by the Cancel button and by closing, and read by the callback on the worker thread.
	''' </summary>
	Private m_bCancelRequested As Boolean
	Private m_bActiveRecognition As Boolean

	''' <summary>
	''' List index of the page to recognize, kept in a field because ThreadStart passes no argument
	''' to the worker.
	''' </summary>
	Private m_nSelectedPageIndex As Integer
	Private m_strModulePath As String

	Public Sub New()
		InitializeComponent()
		m_bCancelRequested = False
		m_bActiveRecognition = False
		m_UpdateProgress = New UpdateProgressDelegate(AddressOf UpdateProgressSafe)
		cbOutputFormats.SelectedIndex = 2

		m_nSelectedPageIndex = -1
		Dim moduleDirInfo As New FileInfo(Application.ExecutablePath)
		m_strModulePath = moduleDirInfo.DirectoryName

		' Two folders above the executable; it is passed only if it exists, and is cleared
		' otherwise.
		Dim strRedistributablesPath As String = m_strModulePath & "\..\..\Redistributables\"
		If (Not Directory.Exists(strRedistributablesPath)) Then
			strRedistributablesPath = ""
		End If

		' Stays -1 when either exception is caught, so the init error message then follows the
		' exception message.
		Dim result As Integer = -1
		' Initialize OCR engine with info from "Redistributables" folder
		Try
			result = OCR_Init(Nothing, Nothing, strRedistributablesPath, Nothing)
		Catch ex As System.DllNotFoundException
			MessageBox.Show("System.DllNotFoundException occurred." & vbLf + vbLf + _
											"Please make sure that SmartOCR_SDK.dll is in the same folder with your executable." & vbLf + vbLf + _
											"Exception description: " & vbLf & ex.Message, "SmartOCR_SDK.dll not found")
		Catch ex As System.BadImageFormatException
			MessageBox.Show("System.BadImageFormatException occurred." & vbLf + vbLf + _
											"Please make sure to build your project with platform target 'x86' instead of 'Any CPU'." & vbLf + vbLf + _
											"Exception description: " & vbLf & ex.Message, "System.BadImageFormatException exception")
		End Try

		If result = -1 Then
			MessageBox.Show("Could not initialize SmartOCR SDK." & vbLf & "Please make sure to place redistributables in the folder of your executable.", "Smart OCR init error")
		End If
	End Sub

	Private Sub RecognizeSelectedThreadProc()
		OCR_RecognizePage(m_nSelectedPageIndex, AddressOf OcrProgressCallback, System.IntPtr.Zero)

		' Invoke waits until the bar is reset to 0, and the flag is cleared only after that, so a
		' new run cannot start before the reset.
		prgRecognition.Invoke(m_UpdateProgress, 0)
		m_bActiveRecognition = False
	End Sub

	Private Sub RecognizeAllThreadProc()
		OCR_RecognizeAllPages(AddressOf OcrProgressCallback, System.IntPtr.Zero)

		prgRecognition.Invoke(m_UpdateProgress, 0)
		m_bActiveRecognition = False
	End Sub

	Private Function OcrProgressCallback(ByVal nEvent As Integer, ByVal dProgress As Double, ByVal pCallbackData As System.IntPtr) As Integer
		' Only events 7 and 8 move the bar, and dProgress is truncated, so 42.9 becomes 42.
		If (nEvent = 7 OrElse nEvent = 8) Then
			Me.prgRecognition.Invoke(m_UpdateProgress, CInt(Math.Truncate(dProgress)))
		End If

		' The return value carries a cancel request to the engine: -1 when cancel was requested,
		' otherwise 1.
		If m_bCancelRequested = True Then
			Return -1
		Else
			Return 1
		End If
	End Function

	Private Sub UpdateProgressSafe(ByVal value As Integer)
		prgRecognition.Value = value
	End Sub

	Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click
		' No pages are added while a recognition thread is still running.
		If m_bActiveRecognition Then
			Return
		End If

		Dim strTestImagesLocation As String
		Dim arrFiles As String()

		Dim SupportedFormats As String = "*.png;*.bmp;*.tif;*.tiff;*.jpg;*.jpeg;*.gif"

		Dim arrSupportedFormats As String() = SupportedFormats.Split(New Char() {";"c})

		strTestImagesLocation = Path.Combine(m_strModulePath, "Test_Images")
		If Directory.Exists(strTestImagesLocation) Then
			For Each strFormat As String In arrSupportedFormats
				Dim nResult As Integer = -1
				arrFiles = Directory.GetFiles(strTestImagesLocation, strFormat)

				For Each strFileName As String In arrFiles
					' On Windows "*.tif" also matches ".tiff" files, which "*.tiff" lists again.
					If Not String.Equals(Path.GetExtension(strFileName), Path.GetExtension(strFormat), StringComparison.OrdinalIgnoreCase) Then
						Continue For
					End If
					nResult = OCR_AddPageFromImage(strFileName)
					' Only images the engine accepted are listed, so list positions follow the
					' order of accepted pages, which m_nSelectedPageIndex relies on.
					If nResult <> -1 Then
						' Add to loaded images list 
						lstLoadedImages.Items.Add(strFileName)
						' Selecting the first listed image raises SelectedIndexChanged, which
						' shows its preview.
						If lstLoadedImages.SelectedItem Is Nothing Then
							lstLoadedImages.SelectedIndex = 0
						End If
					End If
				Next
			Next
		End If
		' Also reached when the folder exists but no image was accepted.
		If lstLoadedImages.SelectedItem Is Nothing Then
			MessageBox.Show("Could not find the test images." & vbLf & _
											"The demo application searches for test images in ""Test_Images"" folder." & vbLf & _
											"This folder must be located in the same directory with the application.")
		End If
	End Sub

	Private Sub btnRecognizeSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecognizeSelected.Click
		If m_bActiveRecognition Then
			Return
		End If

		' SelectedIndex is -1 when nothing is selected, so an empty list and no selection both
		' stop at the check below.
		m_nSelectedPageIndex = If(lstLoadedImages.Items.Count > 0, lstLoadedImages.SelectedIndex, -1)

		If m_nSelectedPageIndex < 0 Then
			Return
		End If

		' The bar and both flags are set on the UI thread before the worker starts, so a second
		' click is refused right away.
		prgRecognition.Value = 0
		m_bCancelRequested = False
		m_bActiveRecognition = True

		Dim thrRecognize As New Thread(New ThreadStart(AddressOf RecognizeSelectedThreadProc))
		thrRecognize.Start()
	End Sub

	Private Sub btnRecognize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecognize.Click
		If m_bActiveRecognition Then
			Return
		End If
		If lstLoadedImages.Items.Count <= 0 Then
			Return
		End If

		prgRecognition.Value = 0
		m_bCancelRequested = False
		m_bActiveRecognition = True
		Dim thrRecognizeAll As New Thread(New ThreadStart(AddressOf RecognizeAllThreadProc))
		thrRecognizeAll.Start()

	End Sub

	Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
		If m_bActiveRecognition Then
			Return
		End If

		' The format code is the combo index plus one, so the default index 2 set in the
		' constructor gives 3.
		Dim exportResult As Integer = OCR_ExportDocument(m_strModulePath & "\ExportedFile", cbOutputFormats.SelectedIndex + 1, 0, 0, 1)

		If exportResult <> -1 Then
			MessageBox.Show("The file is successfully saved to: " & vbLf & """" & m_strModulePath & "\""")
		Else
			MessageBox.Show("Failed to save. Please make sure that the application is started with Administrator privileges and there is at least one recognized page.")
		End If
	End Sub

	Private Sub lstLoadedImages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstLoadedImages.SelectedIndexChanged
		If (lstLoadedImages.SelectedItem Is Nothing) Then
			Return
		End If

		' Disposes the previous preview before replacing it, which releases that image and the
		' file Image.FromFile keeps open.
		If (Not (pbPreview.Image Is Nothing)) Then
			pbPreview.Image.Dispose()
		End If
		pbPreview.Image = System.Drawing.Image.FromFile(lstLoadedImages.SelectedItem.ToString())
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		m_bCancelRequested = True
	End Sub

	Private Sub DemoForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
		' A running recognition stops at its next progress event and ends first: it uses the engine,
		' and its Invoke calls on the progress bar are served here.
		m_bCancelRequested = True
		While m_bActiveRecognition
			Application.DoEvents()
			Thread.Sleep(10)
		End While

		' Errors from releasing the engine are swallowed so the form still closes.
		Try
			OCR_ReleaseAll()
		Catch ex As Exception
		End Try
	End Sub

End Class
