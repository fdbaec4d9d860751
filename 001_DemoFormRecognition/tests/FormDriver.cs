using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace DemoFormRecognition.Tests
{
    /// <summary>
    /// Uses a window as a person would: clicks call its handlers, file dialogs are answered and
    /// message boxes are read and closed. Shared by the tests of both programs.
    /// </summary>
    public static class FormDriver
    {
        private const BindingFlags Members = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance;

        /// <summary>Where the programs' .txt opener writes the path that it was given.</summary>
        public static readonly string OpenedFile;

        static FormDriver()
        {
            // xdg-open finds a harmless opener for .txt files here instead of the desktop's program
            string home = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "form-driver-xdg")).FullName;
            OpenedFile = Path.Combine(home, "opened");
            Directory.CreateDirectory(Path.Combine(home, "applications"));
            File.WriteAllText(Path.Combine(home, "mimeapps.list"), "[Default Applications]\ntext/plain=record.desktop\n");
            File.WriteAllText(Path.Combine(home, "applications", "record.desktop"),
                "[Desktop Entry]\nType=Application\nName=record\nExec=" + home + "/record %f\n");
            File.WriteAllText(Path.Combine(home, "record"), "#!/bin/sh\necho \"$1\" > \"" + OpenedFile + "\"\n");
            Process.Start("chmod", "+x " + home + "/record").WaitForExit();
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home);
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", home);
        }

        /// <summary>
        /// Runs the action; a file dialog that it opens gets fileName, each message box is closed.
        /// Returns the texts of the message boxes.
        /// </summary>
        public static List<string> Run(Action action, string fileName = null)
        {
            var messages = new List<string>();
            var timer = new Timer { Interval = 100 };
            timer.Tick += (sender, e) =>
            {
                foreach (Form open in Application.OpenForms.Cast<Form>().ToArray())
                {
                    if (open.GetType().Name == "MessageBoxForm")
                    {
                        messages.Add((string)open.GetType().GetField("msgbox_text", Members).GetValue(open));
                        open.Close();
                    }
                    else if (fileName != null && Controls<Button>(open).Any(b => b.Text.Replace("&", "") == "Open"))
                    {
                        Controls<ComboBox>(open).First(c => c.Text == "").Text = fileName;
                        Controls<Button>(open).First(b => b.Text.Replace("&", "") == "Open").PerformClick();
                    }
                }
            };
            timer.Start();
            try
            {
                action();
            }
            finally
            {
                timer.Dispose();
            }
            return messages;
        }

        /// <summary>Clicks as a user would: calls the named click handler of the form.</summary>
        public static List<string> Click(Form form, string handler, string fileName = null)
        {
            return Run(() => form.GetType().GetMethod(handler, Members).Invoke(form, new object[] { form, EventArgs.Empty }), fileName);
        }

        /// <summary>A private field, or the property that stands for a Visual Basic WithEvents field.</summary>
        public static T Field<T>(object owner, string name)
        {
            FieldInfo field = owner.GetType().GetField(name, Members);
            return (T)(field != null ? field.GetValue(owner) : owner.GetType().GetProperty(name, Members).GetValue(owner));
        }

        /// <summary>Lets the window work until done() holds; returns the highest value the bar showed.</summary>
        public static int PumpUntil(Func<bool> done, ProgressBar bar)
        {
            int highest = 0;
            var watch = Stopwatch.StartNew();
            while (!done())
            {
                if (watch.Elapsed.TotalSeconds > 120)
                    throw new TimeoutException();
                Application.DoEvents();
                highest = Math.Max(highest, bar.Value);
                System.Threading.Thread.Sleep(10);
            }
            Application.DoEvents();
            return highest;
        }

        /// <summary>Writes an image of black text lines on white, 70 pixels a line.</summary>
        public static void RenderText(string path, ImageFormat format, params string[] lines)
        {
            using (var bitmap = new Bitmap(600, 20 + 70 * lines.Length))
            using (var graphics = Graphics.FromImage(bitmap))
            using (var font = new Font("DejaVu Sans", 28, GraphicsUnit.Pixel))
            {
                graphics.Clear(Color.White);
                for (int i = 0; i < lines.Length; i++)
                    graphics.DrawString(lines[i], font, Brushes.Black, 20, 25 + 70 * i);
                bitmap.Save(path, format);
            }
        }

        private static IEnumerable<T> Controls<T>(Control parent) where T : Control
        {
            foreach (Control child in parent.Controls)
            {
                if (child is T match)
                    yield return match;
                foreach (T inner in Controls<T>(child))
                    yield return inner;
            }
        }
    }
}
