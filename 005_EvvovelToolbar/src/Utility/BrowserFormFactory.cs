/*
 * Creates a new browser form on each call, all of them sharing the one IStaThread that Bootstrap
 * registers as a singleton.
 */
using zallevel;

namespace EvvovelToolbar.Utility {
  public class BrowserFormFactory : IBrowserFormFactory {
    private readonly IStaThread clinicalThread;

    public BrowserFormFactory(IStaThread _clinicalThread) {
      clinicalThread = _clinicalThread;
    }

    public IBrowserForm GetInstance(string url, bool isFirst = false) {
      return new BrowserForm(clinicalThread, url, isFirst);
    }
  }
}
