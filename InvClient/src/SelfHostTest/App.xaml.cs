using System.Windows;
using SelfHostTest;

namespace SelfHostTest {
    /// <summary>
    /// App.xaml の相互作用ロジック
    /// </summary>
    public partial class App : Application
    {
    }

}
