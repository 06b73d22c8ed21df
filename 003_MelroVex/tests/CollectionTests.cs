using System.Linq;
using MelroVex.Util;
using Xunit;

namespace MelroVex.Tests {
    public class CollectionTests {
        [Fact]
        public void HashListKeepsOneNormalizedCopyAcrossResize() {
            HashList<string> list = new HashList<string>(1);
            string first = new string('a', 3);
            Assert.Same(first, list.AddGet(first));
            for (int i = 0; i < 300; i++) list.AddGet("v" + i);   // past 2 << 6: the table doubles
            Assert.Same(first, list.AddGet(new string('a', 3)));
            Assert.Equal(301, list.Size());
            Assert.Null(list.AddGet(null));
            HashValue<string> value = "x";
            Assert.Equal("x", (string)value);
        }

        [Fact]
        public void SmallListSpansNodes() {
            SmallList<object> list = new SmallList<object>();
            for (int i = 0; i < 5000; i++) list.Add(i);
            Assert.Equal(5000, list.Count);
            Assert.Equal(4500, list[4500]);
            list[4097] = "x";
            Assert.Equal(4097, list.IndexOf("x"));
            Assert.True(list.Contains(4999));
            Assert.False(list.Contains(5000));
            Assert.Equal(5000, list.Count());
            Assert.Equal(4999, list.Last());
        }
    }
}
