/*
 * Disposable window contract with WinForms-style show, modal ShowDialog, focus, visibility, close
 * and Closed event members.
 */
using System;
using System.Windows.Forms;

namespace TalmeFen.Pages
{
    public interface IView : IDisposable
    {
        event EventHandler Closed;
        bool Visible {get; set;}
        void Close();
        void Show();
        bool Focus();
        DialogResult ShowDialog();
    }
}
