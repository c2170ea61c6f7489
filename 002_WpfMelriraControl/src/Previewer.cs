using System;

namespace WpfMelriraControl
{
    /// <summary>
    /// プレビューア情報
    /// </summary>
    public class Previewer
    {
        /// <summary>
        /// CLSID
        /// </summary>
        public Guid CLSID { get; set; }
        /// <summary>
        /// プレビューア名
        /// </summary>
        public string Title { get; set; }
    }
}
