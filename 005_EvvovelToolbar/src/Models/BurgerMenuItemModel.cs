/*
 * A single menu entry: a label, the window-opening parameters and optional child entries, which
 * together form a tree. Each entry starts enabled.
 */
namespace EvvovelToolbar.Models
{
    public class BurgerMenuItemModel
    {
        public string Name { get; set; }
        public OpenWindowEventArgs Params { get; set; }
        public BurgerMenuItemModel[] ItemsSource { get; set; }
        public bool ClinicalDependant { get; set; }
        public bool IsEnabled { get; set; } = true;
    }
}
