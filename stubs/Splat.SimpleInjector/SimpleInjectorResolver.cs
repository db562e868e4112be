// Stand-in for Splat.SimpleInjector (not served by any registry): lets the Splat locator (used by
// ReactiveUI) answer from a SimpleInjector container. The initializer collects the registrations
// Splat and ReactiveUI make; once the container is built (locked), the services registered in it
// are answered from it, and everything else from those collected registrations.
using System;
using System.Collections.Generic;
using Container = SimpleInjector.Container;

namespace Splat.SimpleInjector
{
    public class SimpleInjectorInitializer : ModernDependencyResolver
    {
    }

    public static class SimpleInjectorContainerExtensions
    {
        public static void UseSimpleInjectorDependencyResolver(this Container container, SimpleInjectorInitializer initializer) =>
            Locator.SetLocator(new SimpleInjectorDependencyResolver(container, initializer));
    }

    public class SimpleInjectorDependencyResolver : IDependencyResolver
    {
        private readonly Container container;
        private readonly SimpleInjectorInitializer initializer;

        public SimpleInjectorDependencyResolver(Container container, SimpleInjectorInitializer initializer)
        {
            this.container = container;
            this.initializer = initializer;
        }

        // Asking an unlocked container would lock it before the application has registered its services.
        private bool InContainer(Type serviceType, string contract) =>
            contract == null && serviceType != null && container.IsLocked && container.GetRegistration(serviceType) != null;

        public object GetService(Type serviceType, string contract = null) =>
            InContainer(serviceType, contract) ? container.GetInstance(serviceType) : initializer.GetService(serviceType, contract);

        public IEnumerable<object> GetServices(Type serviceType, string contract = null) =>
            InContainer(serviceType, contract) ? new[] { container.GetInstance(serviceType) } : initializer.GetServices(serviceType, contract);

        public bool HasRegistration(Type serviceType, string contract = null) =>
            InContainer(serviceType, contract) || initializer.HasRegistration(serviceType, contract);

        public void Register(Func<object> factory, Type serviceType, string contract = null) =>
            initializer.Register(factory, serviceType, contract);

        public void UnregisterCurrent(Type serviceType, string contract = null) =>
            initializer.UnregisterCurrent(serviceType, contract);

        public void UnregisterAll(Type serviceType, string contract = null) =>
            initializer.UnregisterAll(serviceType, contract);

        public IDisposable ServiceRegistrationCallback(Type serviceType, string contract, Action<IDisposable> callback) =>
            initializer.ServiceRegistrationCallback(serviceType, contract, callback);

        public void Dispose() => initializer.Dispose();
    }
}
