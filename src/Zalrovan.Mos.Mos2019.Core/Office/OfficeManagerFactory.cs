/*
 * Single place to end every Office application this program manages, which here is only the Excel
 * singleton.
 */
namespace Zalrovan.Mos.Mos2019.Core
{
    public static class OfficeManagerFactory
    {
        /// <summary>このプログラムが起動した Office アプリケーションをすべて終了する</summary>
        public static void Quit()
        {
            Excel16Manager.Instance.Quit();
        }
    }
}
