using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelneVel
{
    internal class DocumentEvents
    {
		private List<string> docs;
		private string lastDoc = String.Empty;

		internal DocumentEvents()
		{
			try
            {
                #region Event Handlers

                docs = new List<string>();
				// The drawing open at startup is recorded as already readied, so activating it
				// later skips the upgrade and initialization.
				docs.Add(Active.DocumentManager.CurrentDocument.Name);

                #region Document Activated

                // Remove the document activated event handler (if exists)
                Active.DocumentManager.DocumentActivated += PeltelinSigns.DoNothing;
				// Removing the handler before adding it keeps DocChanged subscribed exactly once,
				// even if this class is constructed again. Delegate removal matches on target and
				// method, so a second instance's handler is not removed.
				Active.DocumentManager.DocumentActivated -= new DocumentCollectionEventHandler(DocChanged);
				Active.DocumentManager.DocumentActivated += new DocumentCollectionEventHandler(DocChanged);
				Active.DocumentManager.DocumentActivated -= PeltelinSigns.DoNothing;

				#endregion

				#region Document To Be Destroyed

				//Remove the document closed event handler (if exists)
				Active.DocumentManager.DocumentToBeDestroyed += PeltelinSigns.DoNothing;
				// Same remove-then-add pattern as for DocumentActivated, so DocToBeDestroyed never
				// runs twice for one close.
				Active.DocumentManager.DocumentToBeDestroyed -= new DocumentCollectionEventHandler(DocToBeDestroyed); ;
				Active.DocumentManager.DocumentToBeDestroyed += new DocumentCollectionEventHandler(DocToBeDestroyed);
				Active.DocumentManager.DocumentToBeDestroyed -= PeltelinSigns.DoNothing;
				#endregion

				#endregion
			}
			catch (Exception ex)
			{
                LoggerUtility.Log("DocumentEvents - DocumentEvents: " + ex.Message);
            }
		}

		#region Document Events

		#region DocChanged
		internal void DocChanged(object sender, DocumentCollectionEventArgs e)
		{
			try
			{
				if (e.Document == null)
				{
					// Hide tool window, if the active document is not available
					PeltelinSigns.toolboxPS.Visible = false;
                    PeltelinSigns.windowQuick.Hide();
                    return;
				}
				// If the current document is active, no event to be fire.
				if (e.Document.Name == lastDoc) return;

				// Lock the document
				using (Active.Document.LockDocument())
				{
					// Start the transaction
					using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
					{
						// Each drawing is upgraded and initialized only the first time it is
						// activated. Names are compared exactly, so the same drawing reopened
						// after closing counts as new.
						if (!docs.Contains(e.Document.Name))
						{
							docs.Add(e.Document.Name);

							// Check if document is upgraded to 2016 version
							Upgrade.Upgrade2016();

							// Call the modular initialization method
							PeltelinSigns.InitializeDoc();
						}

						// Import objects to the project palette
						PeltelinSigns.ImportFromDrawing();
						PeltelinSigns.toolboxLabel.SetLayers();
						PeltelinSigns.toolboxAssembly.SetMode("View");
                        PeltelinSigns.SetTabView(true);
						// Assign current document's name to lastDoc
						lastDoc = e.Document.Name;

						// Commit the changes and dispose the transaction
						tr.Commit();
					}
				}
			}
			catch (System.Exception ex)
			{
                LoggerUtility.Log("DocumentEvents - DocChanged: " + ex.Message);
            }
		}
		#endregion

		#region DocToBeDestroyed
		internal void DocToBeDestroyed(object sender, DocumentCollectionEventArgs e)
		{
			try
			{
				// Closing a drawing that was never activated is ignored.
				if (docs.Contains(e.Document.Name))
				{
					// Count is checked before the removal, so a count of 1 means this is the last
					// tracked drawing.
					if (docs.Count == 1)
					{
						// Hide tool window
						PeltelinSigns.toolboxPS.Visible = false;
                        PeltelinSigns.windowQuick.Hide();
                    }
					// Remove the document from documents list
					docs.Remove(e.Document.Name);
					if (e.Document.Name == lastDoc) lastDoc = String.Empty;
				}
			}
			catch (Exception ex)
			{
                LoggerUtility.Log("DocumentEvents - DocToBeDestroyed: " + ex.Message);
            }
		}
		#endregion

		#endregion
	}
}
