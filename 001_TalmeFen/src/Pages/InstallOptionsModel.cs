/*
 * Model for the install options page that adds nothing to BaseModel.
 */
using TalmeFen.Base;

namespace TalmeFen.Pages
{
    public class InstallOptionsModel : BaseModel
    {
        public InstallOptionsModel() { }
    }
}
