using System.Runtime.InteropServices;

namespace WpfMelriraControl
{
    /// <summary>
    /// PixelFormats.Bgr32 の1ピクセル(4バイト)
    /// </summary>
    /// <remarks>
    /// Fields are in memory order (blue, green, red, then the unused fourth byte), so a Pixel
    /// pointer into a Bgr32 back buffer writes each channel to its own byte.
    /// </remarks>
    [StructLayout(LayoutKind.Sequential)]
    public struct Pixel
    {
        // 青、緑、赤、アルファ(Bgr32 では未使用)
        public byte B, G, R, A;
    }
}
