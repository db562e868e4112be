/*
 * Keeps log lines in an observable collection and re-raises each change to its contents as a
 * LogOutput property change. Views bound to the property therefore refresh on inserts and
 * removals, not only when the whole collection is replaced.
 */
using TalmeFen.Base;
using System.Collections.ObjectModel;
using System.Collections.Specialized;

namespace TalmeFen.Pages
{
    public class ClinicalLogModel : BaseModel
    {
        private ObservableCollection<string> _logOutput;

        public ClinicalLogModel()
        {
            LogOutput = new ObservableCollection<string>();
            LogOutput.CollectionChanged += OnCollectionChanged;
        }

        private void OnCollectionChanged(object s, NotifyCollectionChangedEventArgs e)
        {
            // Bindings on LogOutput only hear property changes, so this relays item-level changes
            // to them.
            OnPropertyChanged("LogOutput");
        }

        public ObservableCollection<string> LogOutput
        {
            get { return _logOutput; }
            set
            {
                if (value != _logOutput)
                {
                    _logOutput = value;
                    OnPropertyChanged("LogOutput");
                }
            }
        }
    }
}
