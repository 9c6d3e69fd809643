using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace BelneVel;

/// <summary>
/// Constructing an instance replaces the shared static PeltelinSigns, so every later instance
/// resets it.
/// </summary>
public class SignsApp
{
    #region attributes

    public static PeltelinSigns peltelinSigns;

    #endregion
                
    #region constructors
    
	public SignsApp()
	{
        peltelinSigns = new PeltelinSigns();
	}

    #endregion
}
