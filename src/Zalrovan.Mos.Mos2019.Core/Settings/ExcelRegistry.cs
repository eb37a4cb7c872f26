/*
 * Reads and writes named Excel option values in the current user's registry hive. Each static
 * instance fixes a key path, a value name and the value assumed when nothing is stored.
 * GetRegistoryInfo wraps a read in a RegistoryInfo that also records whether the key and the value
 * existed, and SetValueToRegistry writes a value back. Each closed type ExcelRegistry<T> has its
 * own copies of the static instances.
 */
using Microsoft.Win32;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>Excel のオプションのレジストリ値 (現在のユーザー)</summary>
    public class ExcelRegistry<T>
    {
        private const string ExcelKey = @"Software\Microsoft\Office\16.0\Excel\";

        /// <summary>発行後にファイルを開く (PDF/XPS)</summary>
        public static readonly ExcelRegistry<T> ViewFixedFormat = new ExcelRegistry<T>(ExcelKey + "Options", "ViewFixedFormat", 1);

        /// <summary>テーブルに新しい行と列を含める (入力オートフォーマット)</summary>
        public static readonly ExcelRegistry<T> AutoExpandListRange = new ExcelRegistry<T>(ExcelKey + "Options", "AutoExpandListRange", 1);

        /// <summary>エラーチェック: 文字列形式の数値</summary>
        public static readonly ExcelRegistry<T> NumberAsText = new ExcelRegistry<T>(ExcelKey + "Options", "NumberAsText", 1);

        /// <summary>マクロの設定 (2: 警告を表示してすべてのマクロを無効にする)</summary>
        public static readonly ExcelRegistry<T> VBAWarnings = new ExcelRegistry<T>(ExcelKey + "Security", "VBAWarnings", 2);

        private readonly object _defaultValue;

        private ExcelRegistry(string key, string name, object defaultValue)
        {
            Key = key;
            Name = name;
            _defaultValue = defaultValue;
        }

        /// <summary>HKEY_CURRENT_USER からのキーのパス</summary>
        public string Key { get; }

        /// <summary>値の名前</summary>
        public string Name { get; }

        /// <summary>今の値。値が無いときは Excel の既定値</summary>
        public RegistoryInfo<T> GetRegistoryInfo()
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Key))
            {
                object value = key?.GetValue(Name);
                // A missing key or value falls back to the default, so HasKey and HasName are the
                // only way to tell that nothing was stored. For example, with no Options key,
                // ViewFixedFormat gives HasKey false, HasName false and Value 1 converted to T.
                return new RegistoryInfo<T>(key != null, value != null, (T)System.Convert.ChangeType(value ?? _defaultValue, typeof(T)));
            }
        }

        public void SetValueToRegistry(T value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(Key))
            {
                // CreateSubKey opens the whole path, creating any part that is missing, and the
                // value is always stored as a DWORD whatever T is.
                key.SetValue(Name, value, RegistryValueKind.DWord);
            }
        }
    }

    /// <summary>レジストリから読んだ値</summary>
    public class RegistoryInfo<T>
    {
        public RegistoryInfo(bool hasKey, bool hasName, T value)
        {
            HasKey = hasKey;
            HasName = hasName;
            Value = value;
        }

        public bool HasKey { get; }
        public bool HasName { get; }
        public T Value { get; }
    }
}
