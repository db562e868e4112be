/*
 * Checks that ToolbarBrowserFunctions.SetMenuItems turns a JSON array of menu entries into
 * BurgerMenuItemModel objects and hands them out through SetMenuItemsEvent, including a submenu
 * given as a JSON string inside an entry.
 */
using EvvovelToolbar.BrowserFunctions;
using EvvovelToolbar.Models;
using Xunit;

namespace EvvovelToolbar.Tests
{
    public class MenuItemsTests
    {
        [Fact]
        public void SetMenuItems_parses_the_page_menu_with_its_submenu_string()
        {
            var functions = new ToolbarBrowserFunctions();
            BurgerMenuItemModel[] items = null;
            // The parsed menu can only be seen through the event, so the handler captures it for
            // the assertions below.
            functions.SetMenuItemsEvent += (s, e) => items = e.MenuItems;

            // The third element is a bare string, and the expected count of two shows that entries
            // which are not objects are dropped; the second entry's items value is itself JSON
            // text that is parsed into its children.
            functions.SetMenuItems(@"[
              {""name"":""Messages"",""height"":500,""width"":400,""url"":""messages"",""xPosition"":10,""isNewWindow"":true,""clinicalDependant"":true},
              {""name"":""More"",""height"":1,""width"":2,""url"":""more"",""xPosition"":0,""isNewWindow"":false,
               ""items"":""[{\""name\"":\""Call\"",\""height\"":3,\""width\"":4,\""url\"":\""call-patient\"",\""xPosition\"":5,\""isNewWindow\"":true}]""},
              ""not an object""]");

            Assert.Equal(2, items.Length);
            Assert.Equal("Messages", items[0].Name);
            Assert.True(items[0].ClinicalDependant);
            Assert.Equal((500, 400, "messages", 10, true), (items[0].Params.Height, items[0].Params.Width, items[0].Params.Path, items[0].Params.XPosition, items[0].Params.IsNewWindow));
            // The second entry has no clinicalDependant key, so it reads as false.
            Assert.False(items[1].ClinicalDependant);
            Assert.False(items[1].Params.IsNewWindow);
            var child = Assert.Single(items[1].ItemsSource);
            Assert.Equal(("Call", "call-patient", 5), (child.Name, child.Params.Path, child.Params.XPosition));
        }
    }
}
