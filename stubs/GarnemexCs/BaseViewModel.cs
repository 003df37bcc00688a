// Stand-in for GARNEMEX.CS (not in the tree): base class of the plotting view models, raising PropertyChanged.
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace GARNEMEX.CS.ViewModels
{
    public abstract class BaseViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
