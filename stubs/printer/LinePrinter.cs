// Stand-in for Intermec.Print.LinePrinter, the terminal's Bluetooth line printer. What is printed
// goes, line by line, to the text file "<printer id>.txt" in the working folder; FormFeed ends a
// page with a form-feed line. Styles change nothing in a text file. Open throws when the file
// can't be opened for writing, as the real printer does when it is off or out of reach.
using System;
using System.IO;
using System.Text;

namespace Intermec.Print
{
    public class LinePrinter
    {
        private readonly string printerId;
        private FileStream output;

        public LinePrinter(string printerId) { this.printerId = printerId; }

        public void Open()
        {
            output = new FileStream(Path.Combine(Environment.CurrentDirectory, printerId + ".txt"), FileMode.Append, FileAccess.Write, FileShare.Read);
        }

        public void Close()
        {
            if (output != null) output.Dispose();
            output = null;
        }

        public void Write(string text) { Write(Encoding.UTF8.GetBytes(text)); }

        public void Write(byte[] data)
        {
            if (output == null) throw new InvalidOperationException("The printer is not open.");
            output.Write(data, 0, data.Length);
        }

        public void NewLine() { Write("\n"); }

        public void FormFeed() { Write("\f\n"); }

        /// <summary>A text file holds no image: only the bitmap's file name is written.</summary>
        public void Bitmap(int offset, int lines, int width, string path) { Write("[" + Path.GetFileName(path) + "]"); }

        public void Normal() { }
        public void BoldOn() { }
        public void BoldOff() { }
        public void DoubleWideOn() { }
        public void DoubleWideOff() { }
        public void UnderlineOn() { }
        public void UnderlineOff() { }
        public void StrikeOutOn() { }
        public void StrikeOutOff() { }
    }
}
