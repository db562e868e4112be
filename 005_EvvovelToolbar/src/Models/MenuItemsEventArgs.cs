/*
 * Carries the top level of a parsed menu tree to subscribers of the menu-items event.
 */
using System;

namespace EvvovelToolbar.Models
{
    public class MenuItemsEventArgs : EventArgs
    {
        public BurgerMenuItemModel[] MenuItems { get; }

        public MenuItemsEventArgs(BurgerMenuItemModel[] menuItems)
        {
            MenuItems = menuItems;
        }
    }
}
