// Stand-in for the Word-to-PDF converter of the library that clsVerarbeitung calls (no registry
// serves it here): it hands the conversion on to LibreOffice (soffice --headless --convert-to pdf).
using System;
using System.Diagnostics;
using System.IO;
using Syncfusion.DocIO.DLS;
using Syncfusion.Pdf;

namespace Syncfusion.DocToPDFConverter
{
    public class DocToPDFConverter
    {
        public PdfDocument ConvertToPDF(WordDocument wordDocument)
        {
            string outDir = Path.Combine(Path.GetTempPath(), "doctopdf-" + Guid.NewGuid().ToString("N"));
            string profile = new Uri(Path.Combine(Path.GetTempPath(), "doctopdf-profile")).AbsoluteUri;
            Directory.CreateDirectory(outDir);
            try
            {
                var start = new ProcessStartInfo("soffice",
                    "-env:UserInstallation=" + profile + " --headless --convert-to pdf --outdir \"" + outDir + "\" \"" + wordDocument.FileName + "\"")
                { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
                using (Process process = Process.Start(start))
                {
                    process.StandardOutput.ReadToEnd();
                    process.StandardError.ReadToEnd();
                    process.WaitForExit();
                }
                string pdf = Path.Combine(outDir, Path.GetFileNameWithoutExtension(wordDocument.FileName) + ".pdf");
                if (!File.Exists(pdf))
                    throw new IOException("LibreOffice could not convert " + wordDocument.FileName);
                return new PdfDocument(File.ReadAllBytes(pdf));
            }
            finally
            {
                Directory.Delete(outDir, true);
            }
        }
    }
}

namespace Syncfusion.Pdf
{
    public class PdfDocument
    {
        private readonly byte[] content;

        public PdfDocument(byte[] content) { this.content = content; }

        public void Save(string fileName) { File.WriteAllBytes(fileName, content); }

        /// <summary>
        /// Close does nothing in this stub, unlike Syncfusion's PdfDocument.Close(true), which
        /// releases the document and its resources; here the converted bytes simply stay in memory
        /// until the object is collected.
        /// </summary>
        public void Close(bool completely) { }
    }
}
