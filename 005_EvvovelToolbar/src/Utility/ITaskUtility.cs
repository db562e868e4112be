/*
 * Wraps running an action as a task and waiting a given number of milliseconds.
 */
using System;
using System.Threading.Tasks;

namespace EvvovelToolbar.Utility
{
    public interface ITaskUtility
    {
        Task Run(Action action);
        Task Delay(int millisecondsDelay);
    }
}
