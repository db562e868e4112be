// Stand-in for Vision's VcCom messaging library (VCCOMLib, COM), which is not to be had here: named
// sessions that send text messages to each other by name. Only what this project calls; sessions
// live in this process, and the Vision server's stand-in is the session named "INPS Server".
using System;
using System.Collections.Generic;
using System.Linq;

namespace VCCOMLib.tlb
{
    public delegate void ReceiveEventHandler(string name, string id, string message);

    public class VcComSession
    {
        private static readonly List<WeakReference<VcComSession>> Sessions = new List<WeakReference<VcComSession>>();
        private static int _lastId;

        private readonly string _id;

        /// <summary>A message sent to this session's name: sender's name, sender's id, text.</summary>
        public event ReceiveEventHandler Receive;

        public VcComSession()
        {
            lock (Sessions)
            {
                _id = (++_lastId).ToString();
                Sessions.Add(new WeakReference<VcComSession>(this));
            }
        }

        /// <summary>The name other sessions send to.</summary>
        public string name { get; set; }

        /// <summary>
        /// Delivers the message to every live session with that name; none listening means the
        /// message is lost, as with no server running.
        /// </summary>
        public void SendToName(string to, string message)
        {
            List<VcComSession> targets;
            lock (Sessions)
            {
                Sessions.RemoveAll(r => !r.TryGetTarget(out _));
                targets = Sessions.Select(r => { r.TryGetTarget(out var s); return s; })
                    .Where(s => s != null && s != this && string.Equals(s.name, to, StringComparison.OrdinalIgnoreCase)).ToList();
            }
            foreach (var target in targets)
            {
                target.Receive?.Invoke(name, _id, message);
            }
        }
    }
}
