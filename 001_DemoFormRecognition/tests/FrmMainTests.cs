/*
 * Tests the recognition window against the real engine, driving it only through FormDriver's
 * clicks and answered dialogs. Each test gets a new window, two rendered images and a two-region
 * template. It checks the window's labels, the result file, and the engine's page and region
 * counts. Those counts are read straight through SmartOcrSdkExports, because the window and the
 * test share one engine in the process.
 */
using System;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;
using SmartOcrSdk;
using Xunit;

namespace DemoFormRecognition.Tests
{
    public class FrmMainTests : IDisposable
    {
        /// <summary>
        /// The folder is shared by all tests, and its files are rewritten by each constructor.
        /// </summary>
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "frmMainTests")).FullName;
        private readonly string imageFile, otherImageFile, templateFile;
        private readonly frmMain form;
        private readonly System.Collections.Generic.List<string> startMessages;
        /// <summary>
        /// This is where recognition writes its output.
        /// </summary>
        private readonly string resultFile = Path.Combine(Path.GetTempPath(), "socr_formrec_res.txt");
        /// <summary>
        /// Each region's text is followed by two newlines, so the two regions give "Form
        /// Recognition", a blank line, "Region Template", then a blank line.
        /// </summary>
        private static readonly string RegionTexts = "Form Recognition" + Environment.NewLine + Environment.NewLine + "Region Template" + Environment.NewLine + Environment.NewLine;

        public FrmMainTests()
        {
            imageFile = Path.Combine(dir, "form.png");
            otherImageFile = Path.Combine(dir, "other.png");
            templateFile = Path.Combine(dir, "regions.sort");
            // RenderText puts line i at y = 25 + 70·i on a 600-pixel-wide, 160-pixel-high image.
            // The template rows at 10 and 80, 70 apart, therefore each hold one line.
            FormDriver.RenderText(imageFile, ImageFormat.Png, "Form Recognition", "Region Template");
            FormDriver.RenderText(otherImageFile, ImageFormat.Png, "Another Image", "Other Words");
            // one region a line of text
            File.WriteAllText(templateFile, "0 10 600 70\n0 80 600 70\n");
            frmMain created = null;
            // Creating the window inside Run captures and closes any message box it shows, so a
            // failure cannot block the test. The window comes out through the lambda because Run
            // returns only the messages.
            startMessages = FormDriver.Run(() => created = new frmMain());
            form = created;
            // Start_OpensWindowWithEngineInitialised asserts that the window is visible.
            form.Show();
        }

        public void Dispose()
        {
            // Closing releases the engine, as Close_ReleasesEngine shows, so the next test starts
            // from an empty engine.
            form.Close();
            form.Dispose();
        }

        private string Label(string name) => FormDriver.Field<Label>(form, name).Text;

        // loads the image and the template, then clicks Recognize; returns that click's messages
        private System.Collections.Generic.List<string> StartRecognition()
        {
            // Deleting the old result file keeps a stale file from passing the check.
            File.Delete(resultFile);
            FormDriver.Click(form, "btnLoadImage_Click", imageFile);
            // The template needs a loaded image first; without one, only a message is shown.
            FormDriver.Click(form, "btnLoadTemplate_Click", templateFile);
            // Recognition continues after this click returns, so callers must pump the window
            // until it ends.
            return FormDriver.Click(form, "btnRecognize_Click");
        }

        [Fact]
        public void Start_OpensWindowWithEngineInitialised()
        {
            Assert.Empty(startMessages);
            Assert.True(form.Visible);
        }

        [Fact]
        public void LoadImage_ShowsPathAndReplacesPages()
        {
            Assert.Empty(FormDriver.Click(form, "btnLoadImage_Click", otherImageFile));
            Assert.Empty(FormDriver.Click(form, "btnLoadImage_Click", imageFile));

            Assert.Equal(imageFile, Label("lblLoadImageFile"));
            // Page 0 exists with no regions and page 1 is absent, so the second load replaced the
            // first page instead of appending one.
            Assert.Equal(0, SmartOcrSdkExports.OCR_GetRegionCountInPage(0));
            Assert.Equal(-1, SmartOcrSdkExports.OCR_GetRegionCountInPage(1));
        }

        [Fact]
        public void LoadTemplate_ShowsPathAndSetsRegions()
        {
            FormDriver.Click(form, "btnLoadImage_Click", imageFile);
            Assert.Empty(FormDriver.Click(form, "btnLoadTemplate_Click", templateFile));

            Assert.Equal(templateFile, Label("lblLoadTemplateFile"));
            Assert.Equal(2, SmartOcrSdkExports.OCR_GetRegionCountInPage(0));
        }

        [Fact]
        public void LoadImage_AfterTemplateAppliesItToNewPage()
        {
            FormDriver.Click(form, "btnLoadImage_Click", imageFile);
            FormDriver.Click(form, "btnLoadTemplate_Click", templateFile);
            // The new page still gets the template's two regions.
            Assert.Empty(FormDriver.Click(form, "btnLoadImage_Click", otherImageFile));

            Assert.Equal(2, SmartOcrSdkExports.OCR_GetRegionCountInPage(0));
        }

        [Fact]
        public void Recognize_WritesRegionTextsAndOpensResult()
        {
            File.Delete(FormDriver.OpenedFile);
            var bar = FormDriver.Field<ProgressBar>(form, "progressRecognition");

            Assert.Empty(StartRecognition());
            // The .txt opener records a path only once the result is opened, which happens after
            // it is written. highest > 0 shows the bar moved during the run, and the bar is back
            // to 0 afterwards.
            int highest = FormDriver.PumpUntil(() => File.Exists(FormDriver.OpenedFile), bar);

            Assert.True(highest > 0);
            Assert.Equal(0, bar.Value);
            Assert.Equal(RegionTexts, File.ReadAllText(resultFile));
            // Trim drops the newline that echo appends.
            Assert.Equal(resultFile, File.ReadAllText(FormDriver.OpenedFile).Trim());
        }

        [Fact]
        public void LoadDuringRecognition_LeavesItsPageAndRegions()
        {
            string oneRegion = Path.Combine(dir, "one.sort");
            File.WriteAllText(oneRegion, "0 10 600 70\n");
            StartRecognition();

            FormDriver.Click(form, "btnLoadImage_Click", otherImageFile);
            // Both loads happen while recognition is still running.
            FormDriver.Click(form, "btnLoadTemplate_Click", oneRegion);
            // The test then waits for the window's own flag to clear before checking that the
            // running job's image, template and output were kept.
            FormDriver.PumpUntil(() => !FormDriver.Field<bool>(form, "m_bActiveRecognition"), FormDriver.Field<ProgressBar>(form, "progressRecognition"));

            Assert.Equal(imageFile, Label("lblLoadImageFile"));
            Assert.Equal(templateFile, Label("lblLoadTemplateFile"));
            Assert.Equal(RegionTexts, File.ReadAllText(resultFile));
        }

        [Fact]
        public void Close_ReleasesEngine()
        {
            FormDriver.Click(form, "btnLoadImage_Click", imageFile);
            form.Close();

            // -1 for page 0 shows that closing released every page.
            Assert.Equal(-1, SmartOcrSdkExports.OCR_GetRegionCountInPage(0));
        }

        [Fact]
        public void Close_DuringRecognition_LetsItFinishThenReleasesEngine()
        {
            StartRecognition();

            form.Close();

            // The result is already complete when Close returns, so closing waited for recognition
            // to finish.
            Assert.Equal(RegionTexts, File.ReadAllText(resultFile));
            Assert.Equal(-1, SmartOcrSdkExports.OCR_GetRegionCountInPage(0));
        }

        [Fact]
        public void MissingOrBadFiles_ShowMessages()
        {
            string badImage = Path.Combine(dir, "bad.png");
            string badTemplate = Path.Combine(dir, "bad.sort");
            File.WriteAllText(badImage, "not an image");
            File.WriteAllText(badTemplate, "left top width height\n");

            // The template is clicked before any image. The bad image then fails to load, so no
            // image is loaded yet and Recognize reports both files missing.
            Assert.Equal(new[] { "Please load an image file first." }, FormDriver.Click(form, "btnLoadTemplate_Click", templateFile));
            Assert.Equal(new[] { "Error on adding page to OCR engine." }, FormDriver.Click(form, "btnLoadImage_Click", badImage));
            Assert.Equal(new[] { "Please load the image and region template files before recognition." }, FormDriver.Click(form, "btnRecognize_Click"));
            // A good image is loaded so that the bad template reaches the engine and fails there.
            FormDriver.Click(form, "btnLoadImage_Click", imageFile);
            Assert.Equal(new[] { "Error on loading region template." }, FormDriver.Click(form, "btnLoadTemplate_Click", badTemplate));
        }
    }
}
