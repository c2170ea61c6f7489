using System;
using System.Collections.Generic;
using Microsoft.Win32;

namespace WpfMelriraControl
{
    /// <summary>
    /// 登録済みプレビューアの管理
    /// </summary>
    public static class PreviewersManager
    {
        // 登録済みプレビューアのレジストリキー (HKEY_LOCAL_MACHINE)
        private const string PreviewHandlersKey = @"SOFTWARE\Microsoft\Windows\CurrentVersion\PreviewHandlers";

        /// <summary>
        /// Previewers read by the last GetAllPreviewers call. WPFPreviewHandler hosts only handlers
        /// listed here.
        /// </summary>
        public static List<Previewer> Previewers { get; private set; } = new List<Previewer>();

        /// <summary>
        /// 登録済みの全プレビューアを取得する
        /// </summary>
        /// <returns>プレビューア一覧</returns>
        public static List<Previewer> GetAllPreviewers()
        {
            List<Previewer> previewers = new List<Previewer>();

            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(PreviewHandlersKey))
            {
                if (key != null)
                {
                    // Each value is named by the handler's CLSID and holds its title. A name that
                    // is not a GUID cannot identify a handler and is skipped.
                    foreach (string name in key.GetValueNames())
                    {
                        Guid clsid;
                        if (Guid.TryParse(name, out clsid))
                        {
                            previewers.Add(new Previewer
                            {
                                CLSID = clsid,
                                Title = key.GetValue(name) as string
                            });
                        }
                    }
                }
            }

            Previewers = previewers;
            return previewers;
        }
    }
}
