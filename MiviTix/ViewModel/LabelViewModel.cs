/*
 * Wraps a label that is set once with a selection flag.
 */
namespace MiviTix.ViewModel
{
    /// <summary>
    /// A label in the label comparison views, selected or not.
    /// </summary>
    public class LabelViewModel : ViewModelBase
    {
        private bool _isSelected;

        public LabelViewModel(ZenleZa.Label label)
        {
            Label = label;
        }

        public ZenleZa.Label Label { get; private set; }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                // The notification is raised only when the flag really changes, so equal writes do
                // not refresh bound views.
                if (value != _isSelected)
                {
                    _isSelected = value;
                    OnPropertyChanged("IsSelected");
                }
            }
        }
    }
}
