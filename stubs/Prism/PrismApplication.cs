// Stand-in for the Prism library, which the package feed does not serve. It holds only what
// Phantom_Canvas.App calls: the application base class and the registry handed to RegisterTypes.
using System.Windows;

namespace Prism.Ioc
{
    /// <summary>Registry handed to <c>RegisterTypes</c>; App registers nothing, so it has no members.</summary>
    public interface IContainerRegistry
    {
    }
}

namespace Prism.DryIoc
{
    using Prism.Ioc;

    /// <summary>
    /// Application whose startup registers the types, creates the shell, makes it the main window
    /// and then calls <see cref="OnInitialized"/>, which shows it.
    /// </summary>
    public abstract class PrismApplication : Application
    {
        protected abstract void RegisterTypes(IContainerRegistry containerRegistry);

        protected abstract Window CreateShell();

        protected virtual void OnInitialized()
        {
            MainWindow?.Show();
        }

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            RegisterTypes(new ContainerRegistry());
            MainWindow = CreateShell();
            OnInitialized();
        }

        private sealed class ContainerRegistry : IContainerRegistry
        {
        }
    }
}
