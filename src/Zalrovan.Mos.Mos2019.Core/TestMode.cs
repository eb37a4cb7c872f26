namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>課題の実施モード</summary>
    public enum TestMode
    {
        /// <summary>1 課題ずつの練習</summary>
        Practice,
        /// <summary>プロジェクトを順に解く模擬試験</summary>
        Real,
    }
}
