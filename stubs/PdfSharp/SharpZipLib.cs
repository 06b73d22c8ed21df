// Stand-in for the zlib classes the maker's modified PDFsharp made public as
// PdfSharp.SharpZipLib (internal in the served PDFsharp): each hands its work to the
// SharpZipLib package's class of the same name.
namespace PdfSharp.SharpZipLib.Zip.Compression {
    public class Inflater : ICSharpCode.SharpZipLib.Zip.Compression.Inflater {
        public Inflater(bool noHeader) : base(noHeader) { }
    }

    public class Deflater : ICSharpCode.SharpZipLib.Zip.Compression.Deflater {
        public Deflater(int level, bool noZlibHeaderOrFooter) : base(level, noZlibHeaderOrFooter) { }
    }
}

namespace PdfSharp.SharpZipLib.Zip.Compression.Streams {
    public class InflaterInputStream : ICSharpCode.SharpZipLib.Zip.Compression.Streams.InflaterInputStream {
        public InflaterInputStream(System.IO.Stream baseInputStream, Inflater inflater) : base(baseInputStream, inflater) { }
    }

    public class DeflaterOutputStream : ICSharpCode.SharpZipLib.Zip.Compression.Streams.DeflaterOutputStream {
        public DeflaterOutputStream(System.IO.Stream baseOutputStream, Deflater deflater) : base(baseOutputStream, deflater) { }
    }
}
