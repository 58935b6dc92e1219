using System.ComponentModel;

namespace Nortavex.Controls.TextEditor
{
    /// <summary>
    /// Reports changes of bound properties (Remarks), so a binding with
    /// DataSourceUpdateMode.OnPropertyChanged writes the new value back.
    /// </summary>
    internal partial class RemarksEdit : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        private void RaisePropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
