using System;
using System.Windows.Forms;
using HomeSeerAPI;
using HomeSeer.PluginSdk.Devices;

/* To access the HomeSeer API, use the object 'hs'. The available methods are listed in the HomeSeer API.
 *
 * To access the HomeSeer 4 plug-in API, use the object 'hs4'. The available methods are documented in the PluginSdk project.
 */

public class TestScript {
    private readonly HomeSeerAPI.IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController hs4 = CSscripts.CSinit.hs4object;

    /// <summary>
    /// The parameter is ignored; device reference 174 is fixed in code.
    /// </summary>
    public void Main(Object parm){
    DateTime a = (DateTime)hs4.GetPropertyByRef((int)174 , EProperty.LastChange);

    // log an item to the HomeSeer log
    hs.WriteLog("test", a.ToString());
        } // end Sub
}
