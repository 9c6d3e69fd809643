using System;

namespace Common;

/// <summary>
/// A simple class to display a wait cursor and reset when done
/// </summary>
public class WaitCursor: IDisposable
{
    #region Constructor

    /// <summary>
    /// Build a wait cursor
    /// </summary>
    public WaitCursor(bool appStarting = false, bool applicationCursor = false)
    {
        // Cursor.Current holds only until the message loop next sets the cursor, so this shows
        // during work that does not pump messages.
        System.Windows.Forms.Cursor.Current = appStarting
            ? System.Windows.Forms.Cursors.AppStarting
            : System.Windows.Forms.Cursors.WaitCursor;

        if (applicationCursor)
            System.Windows.Forms.Application.UseWaitCursor = true;
    }
    #endregion
    public void Dispose()
    {
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
        // Clears the application-wide flag even when this instance did not set it.
        System.Windows.Forms.Application.UseWaitCursor = false;
    }
}
