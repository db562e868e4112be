/*
 * Carries an environment name with a desktop or toolbar open request; an empty string means none
 * was given.
 */
using System;

namespace EvvovelToolbar.Models
{
    public class OpenPageEventArgs : EventArgs
    {
        public string Environment { get; }
        
        public OpenPageEventArgs(string environment)
        {
            Environment = environment;
        }
    }
}
