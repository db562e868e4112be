using System.ComponentModel;

namespace TalmeFen.Base
{
    /// <summary>
    /// Base of the page models: a property setter calls OnPropertyChanged with the property's name.
    /// </summary>
    public class BaseModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
