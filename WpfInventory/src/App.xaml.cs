using System.Windows;
using log4net;
using Unity;
using Unity.Lifetime;
using WpfInventory.Views;
using WpfInventory.Views.Navig;

namespace WpfInventory
{
    /// <summary>
    /// Start of the program: builds the container with the views and view models that are resolved
    /// as one shared instance (by type or by name), shows the splash while MainWindowViewModel runs
    /// the start (configuration, service registration per Schulverwaltung, connection, schools),
    /// then shows the main window with that view model as its DataContext. The service interfaces
    /// are registered by MainWindowViewModel, not here.
    /// </summary>
    public partial class App : Application
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(App));

        private IUnityContainer _container;

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            // The log4net section of App.config writes Inventory.log beside the program.
            log4net.Config.XmlConfigurator.Configure();

            _container = new UnityContainer();

            _container.RegisterType<SplashView2>(new ContainerControlledLifetimeManager());
            _container.RegisterType<MainWindow>(new ContainerControlledLifetimeManager());
            _container.RegisterType<MainWindowViewModel>(new ContainerControlledLifetimeManager());
            _container.RegisterType<VorgangBuchen>("VorgB", new ContainerControlledLifetimeManager());
            _container.RegisterType<VorgangBuchenVM>("VorgBvm", new ContainerControlledLifetimeManager());
            // The two trees of the transfer dialog (VorgangPersonToPerson) and the navigator itself.
            _container.RegisterType<trvNavigatorVM>("1", new ContainerControlledLifetimeManager());
            _container.RegisterType<trvNavigatorVM>("2", new ContainerControlledLifetimeManager());
            _container.RegisterType<trvNavigatorVM>(new ContainerControlledLifetimeManager());
            // View models that are resolved again wherever they are needed and must be the one the
            // view or the event wiring uses.
            _container.RegisterType<CommandsVM>(new ContainerControlledLifetimeManager());
            _container.RegisterType<InventoryMenuVM>(new ContainerControlledLifetimeManager());
            _container.RegisterType<FunktionenVM>(new ContainerControlledLifetimeManager());
            _container.RegisterType<PersonPropertiesVM>(new ContainerControlledLifetimeManager());
            _container.RegisterType<NavigSucheVM>(new ContainerControlledLifetimeManager());

            SplashView2 splash = _container.Resolve<SplashView2>();
            splash.Show();

            // The status bar of the main window is the Commands instance the code reaches as
            // "SBCommands" (and unnamed), so the progress it reports is the one on screen.
            MainWindow mainWindow = _container.Resolve<MainWindow>();
            _container.RegisterInstance<Commands>("SBCommands", mainWindow.SBCommands);
            _container.RegisterInstance<Commands>(mainWindow.SBCommands);
            bool closed = false;
            mainWindow.Closed += (s, a) => closed = true;

            MainWindowViewModel vm = _container.Resolve<MainWindowViewModel>();
            _container.RegisterInstance<MainWindowViewModel>("MWVM", vm);

            if (splash.IsVisible)
            {
                splash.Close();
            }

            // The start can already have ended the program (restart after an update, cancelled
            // log-in, unknown configuration); the main window is closed then.
            if (closed)
            {
                log.Info("Start ended before the main window was shown");
                Shutdown();
                return;
            }

            mainWindow.DataContext = vm;
            this.MainWindow = mainWindow;
            ShutdownMode = ShutdownMode.OnMainWindowClose;
            mainWindow.Show();
        }
    }
}
