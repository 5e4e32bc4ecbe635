using System;
using System.Windows.Forms;
using System.Threading;
using HomeSeerAPI;

/* To access the HomeSeer API, use the object 'hs'. The available methods are listed in the HomeSeer API.
 *
 * To access the HomeSeer 4 plug-in API, use the object 'hs4'. The available methods are documented in the PluginSdk project.
 */

public class testit {
    private readonly HomeSeerAPI.IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController hs4 = CSscripts.CSinit.hs4object;

    /// <summary>
    /// Runs synchronously on the calling thread, so the caller is held for at least five seconds
    /// before the log entry appears.
    /// </summary>
    public void Main(Object parm){
        // A direct cast: a non-string parameter throws InvalidCastException, while null passes
        // through and logs as empty.
        string myParm = (string)parm;
                System.Threading.Thread.Sleep(5000);
                hs.WriteLog("testit", $"myParm={myParm}");
    } // end Sub
}
