/*
 * Drives an OCR engine through three user steps: load an image as a page, load a region or form
 * template onto it, then recognize page 0 on a worker thread. The constructor initializes the
 * engine once and looks for a redistributables folder two levels above the executable. During
 * recognition the engine calls a progress callback, which hands values to the progress bar through
 * Invoke. Afterwards the text of each region is written to a temp file and opened. The volatile
 * m_bActiveRecognition flag is shared by the UI and worker threads; it blocks the load buttons and
 * a second recognition, and closing waits on it before the engine is released.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using System.IO;
using SmartOcrSdk;
using System.Threading;

namespace DemoFormRecognition
{
	public class frmMain : Form
	{
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private System.ComponentModel.IContainer components;

		private System.Windows.Forms.Label lblLoadImageFile;
		private System.Windows.Forms.Label lblLoadTemplateFile;
		private System.Windows.Forms.Button btnLoadImage;
		private System.Windows.Forms.Button btnLoadTemplate;
		private System.Windows.Forms.Button btnRecognize;
		private System.Windows.Forms.ProgressBar progressRecognition;

		private void InitializeComponent()
		{
			this.lblLoadImageFile = new System.Windows.Forms.Label();
			this.lblLoadTemplateFile = new System.Windows.Forms.Label();
			this.btnLoadImage = new System.Windows.Forms.Button();
			this.btnLoadTemplate = new System.Windows.Forms.Button();
			this.btnRecognize = new System.Windows.Forms.Button();
			this.progressRecognition = new System.Windows.Forms.ProgressBar();
			this.SuspendLayout();
			// 
			// lblLoadImageFile
			// 
			this.lblLoadImageFile.AutoSize = true;
			this.lblLoadImageFile.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
			this.lblLoadImageFile.Location = new System.Drawing.Point(166, 20);
			this.lblLoadImageFile.Name = "lblLoadImageFile";
			this.lblLoadImageFile.Size = new System.Drawing.Size(133, 13);
			this.lblLoadImageFile.TabIndex = 0;
			this.lblLoadImageFile.Text = "Please load an image file...";
			// 
			// lblLoadTemplateFile
			// 
			this.lblLoadTemplateFile.AutoSize = true;
			this.lblLoadTemplateFile.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
			this.lblLoadTemplateFile.Location = new System.Drawing.Point(166, 47);
			this.lblLoadTemplateFile.Name = "lblLoadTemplateFile";
			this.lblLoadTemplateFile.Size = new System.Drawing.Size(139, 13);
			this.lblLoadTemplateFile.TabIndex = 1;
			this.lblLoadTemplateFile.Text = "Please load a template file...";
			// 
			// btnLoadImage
			// 
			this.btnLoadImage.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
			this.btnLoadImage.Location = new System.Drawing.Point(12, 15);
			this.btnLoadImage.Name = "btnLoadImage";
			this.btnLoadImage.Size = new System.Drawing.Size(138, 23);
			this.btnLoadImage.TabIndex = 3;
			this.btnLoadImage.Text = "1) Load Image";
			this.btnLoadImage.UseVisualStyleBackColor = true;
			this.btnLoadImage.Click += new System.EventHandler(this.btnLoadImage_Click);
			// 
			// btnLoadTemplate
			// 
			this.btnLoadTemplate.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
			this.btnLoadTemplate.Location = new System.Drawing.Point(12, 42);
			this.btnLoadTemplate.Name = "btnLoadTemplate";
			this.btnLoadTemplate.Size = new System.Drawing.Size(138, 23);
			this.btnLoadTemplate.TabIndex = 4;
			this.btnLoadTemplate.Text = "2) Load Template";
			this.btnLoadTemplate.UseVisualStyleBackColor = true;
			this.btnLoadTemplate.Click += new System.EventHandler(this.btnLoadTemplate_Click);
			// 
			// btnRecognize
			// 
			this.btnRecognize.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
			this.btnRecognize.Location = new System.Drawing.Point(12, 69);
			this.btnRecognize.Name = "btnRecognize";
			this.btnRecognize.Size = new System.Drawing.Size(138, 23);
			this.btnRecognize.TabIndex = 5;
			this.btnRecognize.Text = "3) Recognize";
			this.btnRecognize.UseVisualStyleBackColor = true;
			this.btnRecognize.Click += new System.EventHandler(this.btnRecognize_Click);
			// 
			// progressRecognition
			// 
			this.progressRecognition.Location = new System.Drawing.Point(169, 68);
			this.progressRecognition.Name = "progressRecognition";
			this.progressRecognition.Size = new System.Drawing.Size(259, 23);
			this.progressRecognition.TabIndex = 6;
			// 
			// frmMain
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(440, 112);
			this.Controls.Add(this.progressRecognition);
			this.Controls.Add(this.btnRecognize);
			this.Controls.Add(this.btnLoadTemplate);
			this.Controls.Add(this.btnLoadImage);
			this.Controls.Add(this.lblLoadTemplateFile);
			this.Controls.Add(this.lblLoadImageFile);
			this.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmMain";
			this.Text = "Smart OCR SDK - Demo Form Recognition";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmMain_FormClosing);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		public frmMain()
		{
			InitializeComponent();

			m_bActiveRecognition = false;

			// initialize the progress update delegate
			m_UpdateProgress = new UpdateProgressDelegate(this.UpdateProgressSafe);

			// initialize SmartOCR
			FileInfo exePathInfo = new FileInfo(Application.ExecutablePath);
			// Two levels above the executable's folder; when that folder does not exist, an empty
			// path is passed instead.
			string redistsPath = exePathInfo.DirectoryName + "\\..\\..\\Redistributables\\";
			if (!Directory.Exists(redistsPath))
			{
				redistsPath = "";
			}


			// Preset to -1 so that when either exception below is caught, the general init failure
			// message is shown as well.
			int nRetVal = -1;
			try
			{
				nRetVal = SmartOcrSdkExports.OCR_Init(null, null, redistsPath, null);
			}
			catch (System.DllNotFoundException ex)
			{
				MessageBox.Show("System.DllNotFoundException occurred.\n\n" +
								"Please make sure that SmartOCR_SDK.dll is in the same folder with your executable.\n\n" +
								"Exception description: \n" + ex.Message,
								"SmartOCR_SDK.dll not found");
			}
			catch (System.BadImageFormatException ex)
			{
				MessageBox.Show("System.BadImageFormatException occurred.\n\n" + 
								"Please make sure to build your project with platform target 'x86' instead of 'Any CPU'.\n\n" +
								"Exception description: \n" + ex.Message,
								"System.BadImageFormatException exception");
			}

			if (nRetVal == -1)
			{
				MessageBox.Show("Could not initialize SmartOCR SDK.\n" +
								"Please make sure to place redistributables in the folder of your executable.",
								"Smart OCR init error");
			}
		}

		/// <summary>
		/// Set to true only on the UI thread just before the worker starts, and cleared by the
		/// worker; volatile so the FormClosing wait loop sees the worker's write.
		/// </summary>
		private volatile bool m_bActiveRecognition;

		private string m_strImageFile;
		private string m_strTemplateFile;

		// defines a delegate for signaling the progress update
		private delegate void UpdateProgressDelegate(int value);
		/// <summary>
		/// Target for Invoke from the worker thread, so that progressRecognition.Value is only set
		/// on the UI thread.
		/// </summary>
		private UpdateProgressDelegate m_UpdateProgress;

		private void RecognizeThreadProc()
		{
			// recognize page 0
			int retVal = SmartOcrSdkExports.OCR_RecognizePage(0, OcrProgressCallback, IntPtr.Zero);

			// hide the progress bar
			progressRecognition.Invoke(m_UpdateProgress, 0);

			// -1 is the failure value checked throughout this form; on failure no result file is
			// written.
			if (retVal != -1)
			{
				DisplayRecognizedTextFromRegions();
			}

			// Cleared on the worker thread once the region texts are read and written, so a new
			// recognition can start once this one has finished, whether or not it succeeded.
			m_bActiveRecognition = false;
		}

		private int OcrProgressCallback(int nEvent, double dProgress, IntPtr pCallbackData)
		{
			// Only these two event codes move the bar; all others are ignored. The cast truncates,
			// so 42.9 becomes 42 against the ProgressBar default range of 0 to 100.
			if (nEvent == 7 || nEvent == 8)
			{
				// update the progress bar
				progressRecognition.Invoke(m_UpdateProgress, (int)dProgress);
			}
			return 1;
		}

		/// <summary>
		/// Reads each region of page 0 in two calls per region: a null buffer with size 0 returns
		/// the needed length, then a buffer of that capacity receives the text.
		/// </summary>
		private void DisplayRecognizedTextFromRegions()
		{
			// get region count
			int regionCount = SmartOcrSdkExports.OCR_GetRegionCountInPage(0);

			StringBuilder recognizedText = new StringBuilder();

			for (int regionIndex = 0; regionIndex < regionCount; regionIndex++)
			{
				// get recognized text length
				int length = SmartOcrSdkExports.OCR_GetRecognizedTextFromPageRegion(
									0, regionIndex, null, 0);

				// A region whose length query or text fetch returns -1 is skipped. Texts that
				// succeed are each followed by a blank line, so regions "A" and "B" give "A",
				// newline, newline, "B", newline, newline.
				if (length != -1)
				{
					// retrieve recognized text
					StringBuilder regionText = new StringBuilder(length);
					int retVal = SmartOcrSdkExports.OCR_GetRecognizedTextFromPageRegion(0, regionIndex, regionText, length);

					if (retVal != -1)
					{
						recognizedText.Append(regionText.ToString());
						recognizedText.Append(Environment.NewLine);
						recognizedText.Append(Environment.NewLine);
					}
				}
			}

			// save the recognized text
			string tempPath = Path.GetTempPath();
			// The file name is fixed, so each recognition overwrites the previous result.
			string resultFile = Path.Combine(tempPath, "socr_formrec_res.txt");

			StreamWriter writer = new StreamWriter(resultFile);
			writer.Write(recognizedText);
			writer.Close();
			writer.Dispose();

			// Opens the file in whatever program the shell associates with .txt.
			// Mono's Process.Start(document) fails with "Access denied" before it tries xdg-open,
			// so on Linux the file is handed to xdg-open directly.
			if (Environment.OSVersion.Platform == PlatformID.Unix)
			{
				// The path is quoted so that a temp folder containing spaces stays one argument.
				System.Diagnostics.Process.Start("xdg-open", "\"" + resultFile + "\"");
			}
			else
			{
				System.Diagnostics.Process.Start(resultFile);
			}
		}

		private void btnLoadImage_Click(object sender, EventArgs e)
		{
			// the pages stay as they are while a recognition thread is still running
			if (m_bActiveRecognition)
			{
				return;
			}

			OpenFileDialog dlg = new OpenFileDialog();
			dlg.Title = "Open Image File";
			dlg.Filter = "JPEG Images|*.jpg;*.jpeg|TIFF images|*.tif;*.tiff|PMG Images|*.png|GIF Images|*.gif|Bitmaps|*.bmp|All images|*.jpg;*.jpeg;*.tif;*.tiff;*.png;*.gif;*.bmp";
			// FilterIndex is 1-based, so 6 selects the "All images" entry.
			dlg.FilterIndex = 6;
			if (dlg.ShowDialog() == DialogResult.OK && File.Exists(dlg.FileName))
			{
				m_strImageFile = dlg.FileName;
				lblLoadImageFile.Text = m_strImageFile;

				// remove any existing pages
				SmartOcrSdkExports.OCR_RemoveAllPages();

				// add the page with the sample image
				int pageIndex = SmartOcrSdkExports.OCR_AddPageFromImage(m_strImageFile);
				// On success the template chosen earlier, if any, is applied again to the new
				// page. File.Exists(null) is false, so nothing is applied before a template has
				// been picked.
				if (pageIndex != -1)
				{
					// load the template file if present
					if (File.Exists(m_strTemplateFile))
					{
						pageIndex = SmartOcrSdkExports.OCR_LoadRegionTemplate(m_strTemplateFile, -1);
						if (pageIndex == -1)
						{
							MessageBox.Show("Error on loading region template.");
						}
					}
				}
				else
				{
					MessageBox.Show("Error on adding page to OCR engine.");
				}
			}

			dlg.Dispose();
		}

		private void btnLoadTemplate_Click(object sender, EventArgs e)
		{
			// the regions stay as they are while a recognition thread is still running
			if (m_bActiveRecognition)
			{
				return;
			}

			// load template file for the already loaded image
			if (File.Exists(m_strImageFile))
			{
				OpenFileDialog dlg = new OpenFileDialog();
				dlg.Title = "Open Region or Form Template File";
				dlg.Filter = "Region Template File|*.sort|Form Template File|*.sft|Template Files|*.sort;*.sft";
				// Selects the combined "Template Files" entry.
				dlg.FilterIndex = 3;
				if (dlg.ShowDialog() == DialogResult.OK && File.Exists(dlg.FileName))
				{
					m_strTemplateFile = dlg.FileName;
					lblLoadTemplateFile.Text = m_strTemplateFile;

					int pageIndex = SmartOcrSdkExports.OCR_LoadRegionTemplate(m_strTemplateFile, -1);
					if (pageIndex == -1)
					{
						MessageBox.Show("Error on loading region template.");
					}
				}
				dlg.Dispose();
			}
			else
			{
				MessageBox.Show("Please load an image file first.");
			}
		}

		private void btnRecognize_Click(object sender, EventArgs e)
		{
			// start recognition only if the image and template have been loaded
			if (File.Exists(m_strImageFile) && File.Exists(m_strTemplateFile))
			{
				if (!m_bActiveRecognition)
				{
					// reset the progress bar
					progressRecognition.Value = 0;

					// Set before the thread starts, so a quick second click cannot start a second
					// recognition.
					m_bActiveRecognition = true;

					// A foreground thread, since IsBackground defaults to false.
					Thread recognizeThread = new Thread(RecognizeThreadProc);
					recognizeThread.Start();
				}
			}
			else
			{
				MessageBox.Show("Please load the image and region template files before recognition.");
			}
		}

		// updates the progress bar
		private void UpdateProgressSafe(int value)
		{
			progressRecognition.Value = value;
		}

		private void frmMain_FormClosing(object sender, FormClosingEventArgs e)
		{
			// a running recognition thread finishes first: it uses the engine, and its Invoke
			// calls on the progress bar are served here
			while (m_bActiveRecognition)
			{
				// Pumping messages lets the worker's blocking Invoke calls complete. Without this,
				// the worker would wait on the UI thread forever and the flag would never clear.
				Application.DoEvents();
				Thread.Sleep(10);
			}

			// release all SDK resources - engine instances, loaded or created pages etc
			try
			{
				// Every exception is swallowed, for example when the DLL failed to load at
				// startup, so closing the form is never stopped here.
				SmartOcrSdkExports.OCR_ReleaseAll();
			}
			catch (System.Exception)
			{
			}
		}
	}
}
