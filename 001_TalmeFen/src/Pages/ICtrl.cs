/*
 * Controller contract that registers a model; T is contravariant, so ICtrl<Base> also serves as
 * ICtrl<Derived>.
 */
namespace TalmeFen.Pages
{
    public interface ICtrl<in T>
    {
        void Register(T _model);
    }
}
