/*
 * A user control that hosts a preview element. Its constructor loads the previewer list through
 * PreviewersManager.GetAllPreviewers, and DoPreview and Unload pass straight through to the
 * WPFPreview element.
 */
using System.Windows;
using System.Windows.Controls;

namespace WpfMelriraControl
{
    public partial class Preview : UserControl
    {
        public Preview()
        {
            InitializeComponent();

            // プレビューアを初期化する
            PreviewersManager.GetAllPreviewers();
        }

        /// <summary>
        /// Windowsリソース ストアのプレビューアを表示する
        /// </summary>
        /// <param name="strPath">Windowsリソース ストアのパス</param>
        public void DoPreview(string strPath)
        {
            WPFPreview.Preview(strPath);
        }

        /// <summary>
        /// アンロード
        /// </summary>
        public void Unload()
        {
            WPFPreview.Unload();
        }
    }
}
