// Stand-in for the maker's additions to PDFsharp's content parsing (the served PDFsharp's
// CParser is sealed and lacks them): CParser walks a page's content operator by operator and
// line by line, COperator.ToText gives the text an operator shows, and PdfPage.Content gives
// the page's content as one stream whose unfiltered bytes can be replaced. Tokens come from
// the package's CLexer, operators from the package's ContentReader.
using System.Collections.Generic;
using System.Text;
using PdfSharp.Pdf.Content.Objects;

namespace PdfSharp.Pdf.Content {
    public sealed class CParser {
        // Start and end offsets in Content of each operator together with its operands.
        private readonly List<int[]> ops = new List<int[]>();
        private int next;

        public CParser(PdfPage page) {
            Content = page.Content.Stream.UnfilteredValue;
            CLexer lexer = new CLexer(Content);
            int start = 0;
            CSymbol symbol;
            while ((symbol = lexer.ScanNextToken()) != CSymbol.Eof && symbol != CSymbol.Error) {
                if (symbol != CSymbol.Operator) continue;
                // The lexer stands two characters past the operator's last one.
                int end = System.Math.Min(lexer.Position - 2, Content.Length);
                while (end < Content.Length && !IsDelimiter((char)Content[end])) end++;
                ops.Add(new[] { start, end });
                start = end;
            }
        }

        /// <summary>The page's content, all its streams joined and unfiltered.</summary>
        public byte[] Content { get; private set; }

        /// <summary>True once every operator has been read.</summary>
        public bool EOF { get { return next >= ops.Count; } }

        /// <summary>Two characters past the end of the last operator read, as the lexer counts.</summary>
        public int Position { get { return next == 0 ? 0 : ops[next - 1][1] + 2; } }

        /// <summary>The next operator with its operands, or null at the end.</summary>
        public COperator ReadNextOperator() {
            if (EOF) return null;
            int[] op = ops[next++];
            // A line end after the operator, as the package's parser needs one to end it.
            byte[] part = new byte[op[1] - op[0] + 1];
            System.Array.Copy(Content, op[0], part, 0, part.Length - 1);
            part[part.Length - 1] = (byte)'\n';
            CSequence seq = ContentReader.ReadContent(part);
            return seq.Count > 0 ? seq[seq.Count - 1] as COperator : null;
        }

        /// <summary>
        /// The text shown on the next line: the text of the show operators up to the next move to
        /// a new line (Td, TD, Tm, T*) or the end of the text object.
        /// </summary>
        public string ReadLine() {
            StringBuilder line = new StringBuilder();
            COperator op;
            while ((op = ReadNextOperator()) != null) {
                OpCodeName name = op.OpCode.OpCodeName;
                if (line.Length > 0 && (name == OpCodeName.Td || name == OpCodeName.TD || name == OpCodeName.Tm || name == OpCodeName.Tx || name == OpCodeName.ET)) break;
                line.Append(op.ToText());
            }
            return line.ToString();
        }

        private static bool IsDelimiter(char c) {
            return char.IsWhiteSpace(c) || c == '\0' || "()<>[]{}/%".IndexOf(c) >= 0;
        }
    }
}

namespace PdfSharp.Pdf.Content.Objects {
    public static class COperatorExtensions {
        /// <summary>The text a show operator (Tj, TJ, ', ") puts on the page; "" for others.</summary>
        public static string ToText(this COperator op) {
            StringBuilder text = new StringBuilder();
            if (op.OpCode.OpCodeName == OpCodeName.Tj || op.OpCode.OpCodeName == OpCodeName.TJ || op.OpCode.OpCodeName == OpCodeName.QuoteSingle || op.OpCode.OpCodeName == OpCodeName.QuoteDbl) {
                foreach (CObject operand in op.Operands) {
                    if (operand is CString) text.Append(((CString)operand).Value);
                    if (operand is CArray) foreach (CObject item in (CArray)operand) if (item is CString) text.Append(((CString)item).Value);
                }
            }
            return text.ToString();
        }
    }
}

namespace PdfSharp.Pdf {
    public static class PdfPageContentExtensions {
        extension(PdfPage page) {
            /// <summary>The page's content as one stream.</summary>
            public PageContent Content { get { return new PageContent(page); } }
        }
    }

    public sealed class PageContent {
        private readonly PdfPage page;

        internal PageContent(PdfPage page) { this.page = page; }

        public PageContent Stream { get { return this; } }

        /// <summary>
        /// All the page's content streams joined, unfiltered. Setting it makes the page's first
        /// content stream hold the bytes, unfiltered, and drops the others.
        /// </summary>
        public byte[] UnfilteredValue {
            get { return page.Contents.CreateSingleContent().Stream.Value; }
            set {
                PdfDictionary first = page.Contents.Elements.GetDictionary(0);
                first.Stream.Value = value;
                first.Elements.Remove("/Filter");
                first.Elements.Remove("/DecodeParms");
                while (page.Contents.Elements.Count > 1) page.Contents.Elements.RemoveAt(1);
            }
        }
    }
}
