namespace calvovio.library {
    public abstract partial class EmisBaseApi : cls_EMIS, IClinicalAPI {
    }
}
