/*
 * Keeps user settings in memory on a shared Instance. Every property setter calls Set, which
 * stores a changed value and raises ValueChanged with the property name and the value as a string,
 * so a subscriber can persist it.
 */
namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// 利用者の設定。値が変わると ValueChanged (設定名、新しい値) を発生させ、
    /// 受け取った側 (プログラムの My.Settings) が保存する。
    /// </summary>
    public class SettingUtility
    {
        public delegate void ValueChangedEventHandler(string key, string value);

        public event ValueChangedEventHandler ValueChanged;

        public static SettingUtility Instance { get; } = new SettingUtility();

        private bool _settingsButtonVisible;
        private string _resultDatSavePath;
        private string _userName;
        private string _lastUpdateVersion;
        private bool _useStoreApp;

        public bool SettingsButton_Visible
        {
            get { return _settingsButtonVisible; }
            // The key comes from nameof, so renaming a property changes the key the subscriber
            // receives.
            set { Set(ref _settingsButtonVisible, value, nameof(SettingsButton_Visible)); }
        }

        public string ResultDatSavePath
        {
            get { return _resultDatSavePath; }
            set { Set(ref _resultDatSavePath, value, nameof(ResultDatSavePath)); }
        }

        public string UserName
        {
            get { return _userName; }
            set { Set(ref _userName, value, nameof(UserName)); }
        }

        public string LastUpdateVersion
        {
            get { return _lastUpdateVersion; }
            set { Set(ref _lastUpdateVersion, value, nameof(LastUpdateVersion)); }
        }

        public bool UseStoreApp
        {
            get { return _useStoreApp; }
            set { Set(ref _useStoreApp, value, nameof(UseStoreApp)); }
        }

        private void Set<T>(ref T field, T value, string key)
        {
            // Equals treats two nulls as equal. Setting a field to the value it already holds
            // raises nothing, and that includes false or null on a fresh instance.
            if (Equals(field, value)) return;
            field = value;
            // A null value is passed on as null, not as an empty string; a bool arrives as its
            // ToString text.
            ValueChanged?.Invoke(key, value == null ? null : value.ToString());
        }
    }
}
