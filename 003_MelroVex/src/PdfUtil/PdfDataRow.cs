/*
 * Holds one serializable PDF record: an ID, its raw bytes and a list of detail rows that carry
 * page information. The row's page number and count come from its first detail, so a row built
 * with the five-argument constructor reports them at once, while other rows report zero until a
 * detail is added.
 */
using System;
using System.Collections.Generic;

namespace MelroVex.PdfUtil {
    [Serializable]
    public class PdfDataRow {
        public int ID;
        public byte[] Pdf;

        public List<PdfDetailRow> Details;

        /// <summary>
        /// Returns 0 when there are no details, and later details never affect this value.
        /// </summary>
        public int PageNumber {
            get {
                return Details.Count > 0 ? Details[0].PageNumber : 0;
            }
        }

        public int PageCount {
            get {
                return Details.Count > 0 ? Details[0].PageCount : 0;
            }
        }

        /// <summary>
        /// Chains to the two-argument constructor, so an unset row has ID -1, no PDF bytes and an
        /// empty detail list.
        /// </summary>
        public PdfDataRow()
            : this(-1, null) {
        }

        public PdfDataRow(int id, byte[] pdf) {
            Pdf = pdf;
            this.ID = id;
            Details = new List<PdfDetailRow>();
        }

        public PdfDataRow(int id, byte[] pdf, int detailID, int pageNumber, int pageCount) {
            Pdf = pdf;
            this.ID = id;
            Details = new List<PdfDetailRow>();
            Details.Add( new PdfDetailRow(detailID, pageNumber, pageCount));
        }
        /// <summary>
        /// A null PDF is shown with length 0.
        /// </summary>
        public override string ToString() {
            return "[ID=" + ID + " PdfLen=" + (Pdf != null ? Pdf.Length : 0) +
                " Details=" + Details.Count + " PN=" + PageNumber + " PC=" + PageCount + "]";
        }

    }

    [Serializable]
    public class PdfDetailRow {
        public int ID;
        public int PageNumber;
        public int PageCount;

        /// <summary>
        /// A default detail has ID -1 and a page number and count of zero.
        /// </summary>
        public PdfDetailRow()
            : this(-1, 0,0) {
        }

        public PdfDetailRow(int id, int pageNumber, int pageCount) {
            this.ID = id;
            this.PageNumber = pageNumber;
            this.PageCount = pageCount;
        }
        public override string ToString() {
            return "[ID=" + ID + " PN=" + PageNumber + " PC=" + PageCount + "]";
        }
    }
}
