// Stand-in for AutoCAD's Autodesk.AutoCAD.AcInfoCenterConn.InfoCenterManager (see stubs/AutoCAD): the InfoCenter
// connection; the parts only make one (their notifications go through TrayItem.ShowBubbleWindow).
namespace Autodesk.AutoCAD.AcInfoCenterConn
{
    public class InfoCenterManager
    {
    }
}
