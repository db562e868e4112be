// Stand-in for ReactiveUI.WPF (not served by any registry): the WPF services ReactiveUI 20 loads by
// assembly name ("ReactiveUI.Wpf.Registrations, ReactiveUI.Wpf") when InitializeReactiveUI runs:
// view activation, dependency-property change notification, bool-to-Visibility binding and the
// dispatcher as the main-thread scheduler.
using System;
using System.ComponentModel;
using Expression = System.Linq.Expressions.Expression;
using System.Reactive.Concurrency;
using System.Reactive.Disposables;
using System.Reactive.Linq;
using System.Reflection;
using System.Windows;
using Splat;

namespace ReactiveUI.Wpf
{
    public class Registrations : IWantsToRegisterStuff
    {
        public void Register(Action<Func<object>, Type> registerFunction)
        {
            // Only these three services are registered here; the ReactiveUI.Wpf registrations add
            // more, such as the AutoDataTemplateBindingHook property binding hook, so ItemsControl
            // bindings get no automatic data template in this stub.
            registerFunction(() => new ActivationForViewFetcher(), typeof(IActivationForViewFetcher));
            registerFunction(() => new DependencyObjectObservableForProperty(), typeof(ICreatesObservableForProperty));
            registerFunction(() => new BooleanToVisibilityTypeConverter(), typeof(IBindingTypeConverter));

            if (!ModeDetector.InUnitTestRunner())
            {
                RxApp.MainThreadScheduler = new WaitForDispatcherScheduler(() => DispatcherScheduler.Current);
                RxApp.TaskpoolScheduler = TaskPoolScheduler.Default;
            }
        }
    }

    /// <summary>A framework element is active from Loaded until Unloaded (a window also until Closed).</summary>
    public class ActivationForViewFetcher : IActivationForViewFetcher
    {
        public int GetAffinityForView(Type view) => typeof(FrameworkElement).IsAssignableFrom(view) ? 10 : 0;

        public IObservable<bool> GetActivationForView(IActivatableView view)
        {
            if (view is not FrameworkElement element)
                return Observable.Empty<bool>();

            var loaded = Observable.FromEvent<RoutedEventHandler, bool>(
                h => (s, e) => h(true), h => element.Loaded += h, h => element.Loaded -= h);
            var unloaded = Observable.FromEvent<RoutedEventHandler, bool>(
                h => (s, e) => h(false), h => element.Unloaded += h, h => element.Unloaded -= h);
            var changes = loaded.Merge(unloaded);
            if (element is Window window)
            {
                changes = changes.Merge(Observable.FromEvent<EventHandler, bool>(
                    h => (s, e) => h(false), h => window.Closed += h, h => window.Closed -= h));
            }
            return changes.DistinctUntilChanged();
        }
    }

    /// <summary>Change notification for dependency properties (FooProperty fields).</summary>
    public class DependencyObjectObservableForProperty : ICreatesObservableForProperty
    {
        public int GetAffinityForObject(Type type, string propertyName, bool beforeChanged = false)
        {
            if (beforeChanged || !typeof(DependencyObject).IsAssignableFrom(type))
                return 0;
            return FindProperty(type, propertyName) != null ? 4 : 0;
        }

        public IObservable<IObservedChange<object, object>> GetNotificationForProperty(object sender, Expression expression, string propertyName, bool beforeChanged = false, bool suppressWarnings = false)
        {
            var type = sender.GetType();
            var descriptor = DependencyPropertyDescriptor.FromProperty(FindProperty(type, propertyName), type);
            return Observable.Create<IObservedChange<object, object>>(observer =>
            {
                EventHandler handler = (s, e) => observer.OnNext(new ObservedChange<object, object>(sender, expression, default));
                descriptor.AddValueChanged(sender, handler);
                return Disposable.Create(() => descriptor.RemoveValueChanged(sender, handler));
            });
        }

        private static DependencyProperty FindProperty(Type type, string propertyName) =>
            type.GetField(propertyName + "Property", BindingFlags.Public | BindingFlags.Static | BindingFlags.FlattenHierarchy)?.GetValue(null) as DependencyProperty;
    }

    /// <summary>true shows, false collapses.</summary>
    public class BooleanToVisibilityTypeConverter : IBindingTypeConverter
    {
        public int GetAffinityForObjects(Type fromType, Type toType) =>
            fromType == typeof(bool) && toType == typeof(Visibility) ? 10 : 0;

        public bool TryConvert(object from, Type toType, object conversionHint, out object result)
        {
            // The conversion hint is ignored in this stub, so false always collapses; ReactiveUI's
            // converter reads its BooleanToVisibilityHint to invert the value or to use Hidden
            // instead of Collapsed.
            result = from is true ? Visibility.Visible : Visibility.Collapsed;
            return true;
        }
    }
}
