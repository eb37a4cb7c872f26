namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>Office アプリケーションを操作するマネージャの基底</summary>
    public abstract class AbstractOfficeManager
    {
        /// <summary>アプリケーションが使えるなら True</summary>
        public abstract bool IsInstalledApplication();

        /// <summary>このプログラムが起動したアプリケーションを終了する</summary>
        public abstract void Quit();
    }
}
