/*
 * Disposable contract exposing its clinical system and async Poll, Connect and Disconnect
 * operations.
 */
using System;
using System.Threading.Tasks;
using TalmeFen.Clinical;

namespace TalmeFen 
{
    public interface IQueue : IDisposable
    {
        IClinicalSystem ClinicalSystem { get; }
        Task Poll();
        Task Connect();
        Task Disconnect();
    }
}
