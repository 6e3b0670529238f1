// Stand-in for the Word document class of the converter library that clsVerarbeitung calls
// (no registry serves that library here). It only checks that the file is a Word document.
using System.IO;
using Syncfusion.OfficeChartToImageConverter;

namespace Syncfusion.DocIO
{
    public enum FormatType { Automatic }
}

namespace Syncfusion.DocIO.DLS
{
    public class WordDocument
    {
        public WordDocument(string fileName, FormatType formatType)
        {
            byte[] head = new byte[8];
            using (FileStream stream = File.OpenRead(fileName))
                stream.Read(head, 0, head.Length);
            // A .doc/.dot is an OLE compound file, a .docx/.docm/.dotx/.dotm a ZIP package.
            bool ole = head[0] == 0xD0 && head[1] == 0xCF && head[2] == 0x11 && head[3] == 0xE0;
            bool zip = head[0] == (byte)'P' && head[1] == (byte)'K' && head[2] == 3 && head[3] == 4;
            if (!ole && !zip)
                throw new IOException("Not a Word document: " + fileName);
            // The caller's paths use '\' (Windows); GetFullPath gives the name that soffice understands.
            FileName = Path.GetFullPath(fileName);
        }

        public string FileName { get; }

        public ChartToImageConverter ChartToImageConverter { get; set; }

        public void Close() { }
    }
}

namespace Syncfusion.OfficeChartToImageConverter
{
    public class ChartToImageConverter { }
}
