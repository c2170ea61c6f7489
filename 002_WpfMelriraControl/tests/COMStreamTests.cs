using System.IO;
using System.Runtime.InteropServices.ComTypes;
using Xunit;

namespace WpfMelriraControl.Tests
{
    /// <summary>
    /// COMStream is what a preview component reads the file through; the rest of the preview
    /// needs WPF and the shell, which these machines lack.
    /// </summary>
    public class COMStreamTests
    {
        [Fact]
        public void ReadOnlyStreamReportsReadModeAndLength()
        {
            using (var comStream = new COMStream(new MemoryStream(new byte[] { 1, 2, 3 }, false)))
            {
                STATSTG stat;
                comStream.Stat(out stat, 0);

                Assert.Equal(0, stat.grfMode);
                Assert.Equal(3, stat.cbSize);
            }
        }
    }
}
