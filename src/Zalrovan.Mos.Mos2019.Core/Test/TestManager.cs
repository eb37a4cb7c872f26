/*
 * Shared single instance holding the running session. TestContent sets it in Start and clears it
 * in Grade.
 */
namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>いま実施中の練習か模擬試験</summary>
    public class TestManager
    {
        public static TestManager Instance { get; } = new TestManager();

        public TestContent CurrentTestContent { get; set; }
    }
}
