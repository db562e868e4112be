/*
 * Single-instance support: the first instance listens for the arguments that later launches pass
 * to it and receives them through an observable.
 */
using System;
using System.Collections.Generic;
using SingleInstance.Extensions.Reactive.Core;

namespace EvvovelToolbar.Utility
{
    public interface ISingleInstanceUtility
    {
        IObservable<string[]> ArgumentsReceived { get; }
        bool IsFirstInstance { get; }
        void ListenForArgumentsFromSuccessiveInstances();
        bool PassArgumentsToFirstInstance(IEnumerable<string> arguments);
    }
}
