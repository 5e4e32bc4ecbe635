using System;
using System.Windows.Forms;
using HomeSeerAPI;

/* To access the HomeSeer API, use the object 'hs'. The available methods are listed in the HomeSeer API.
 *
 * To access the HomeSeer 4 plug-in API, use the object 'hs4'. The available methods are documented in the PluginSdk project.
 */

public class newcsscriptname {
    private readonly HomeSeerAPI.IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController hs4 = CSscripts.CSinit.hs4object;

    public void Main(Object parm){
                // Convert.ToString accepts any parameter type, and null gives an empty string, so
                // Split still yields one element.
                string allStr = System.Convert.ToString(parm);
                // Consecutive or edge '|' characters produce empty entries, which are kept.
                string[] allArr = allStr.Split(new char[] { '|' });
            } // end Sub
}
