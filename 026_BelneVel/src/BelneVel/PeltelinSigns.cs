/*
 * Builds, previews and reads back road-sign assemblies made of panel and post block references in
 * an AutoCAD/Civil 3D drawing, and it hosts the palette that drives them. Panel and post blocks
 * are cloned from library drawings into a target database and placed by a row-and-column layout;
 * for previews they are drawn off-screen into a frozen WPF bitmap. Sign data lives in named
 * xrecords in each entity's extension dictionary. The import path scans model space, groups
 * entities by the assembly name stored in those records and rebuilds the shared static Assemblies
 * collection. Most state is static and shared by all callers, and Initialize must run first
 * because it creates appSettings, the tool windows and the palette set.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;
using Common.Forms;
using BelneVel.Forms;
using BelneVel.Properties;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using acApp = Autodesk.AutoCAD.ApplicationServices.Application;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BelneVel
{
	/// <summary>
	/// Only PanelRotation is an instance property and raises PropertyChanged. Every static property
	/// raises StaticPropertyChanged instead, which is the event name WPF bindings to static
	/// properties listen for.
	/// </summary>
	public class PeltelinSigns : INotifyPropertyChanged
	{
		#region Fields
		/// <summary>
		/// InitializeDoc creates copyEvent, refreshEvent and toolTipExtra, and Initialize creates
		/// documentEvents. Each call replaces the earlier instance rather than reusing it.
		/// </summary>
		internal static CopyEvent copyEvent;
		internal static DocumentEvents documentEvents;
		internal static ToolTipExtra toolTipExtra;
		internal static RefreshEvent refreshEvent;
		private static string mode;
		private static ObservableCollection<string> cbAlignmentCollection;
		private static ObservableCollection<string> panelonlypayitems;
		private static ObservableCollection<SignAssembly> assemblies;
		/// <summary>
		/// Backing fields for CurAssembly and CurPanel. SetCurAssembly writes curAssembly directly
		/// and so skips the change notification.
		/// </summary>
		private static SignAssembly curAssembly;
		private static SignPanel curPanel;
		/// <summary>
		/// Per-instance value bound through PanelRotation. The degree values that CloneBlock
		/// understands come from the shared PanelRotations list.
		/// </summary>
		private double panelRotation;
		public static ObjectId contextId;
		private static ObservableCollection<double> panelRotations;

		/// <summary>
		/// At most one message window exists at a time, because DisplayMessage closes the current
		/// one before it creates the next. The timer is shared across calls, and restarting it
		/// postpones the automatic close.
		/// </summary>
		private static WindowMessage windowMessage = null;
		private static DispatcherTimer timerMessage = new DispatcherTimer();
		/// <summary>
		/// Null until Initialize runs. AddSignPanelToDatabase, AddSignPostToDatabase and
		/// UpdateAssembly dereference it, so calling them first throws, and their catch blocks turn
		/// that into a logged failure.
		/// </summary>
		internal static ApplicationSettings appSettings = null;

		/// <summary>
		/// A non-null palette set is the marker Initialize checks, so a second Initialize call
		/// returns true without rebuilding anything.
		/// </summary>
		public static PaletteSet toolboxPS = null;
		public static ToolboxAssembly toolboxAssembly = null;
		public static ToolboxLabel toolboxLabel = null;
		public static ToolboxOther toolboxOther = null;
		public static ToolboxSettings toolboxSettings = null;
		public static WindowCleanUp windowCleanup = null;
		public static WindowQuick windowQuick = null;
		/// <summary>
		/// Namespace input to CreateDeterministicGuid. Changing it changes the GUID derived for
		/// every palette name.
		/// </summary>
		private static readonly Guid PaletteGuidNamespace = new Guid("F7EBA678-D671-4981-965E-2F4211CA90EB");
		#endregion

		#region Events
		/// <summary>
		/// Starting from an empty delegate means the list is never null, so
		/// NotifyStaticPropertyChanged can call Invoke without a null check.
		/// </summary>
		public static event EventHandler<PropertyChangedEventArgs> StaticPropertyChanged = delegate { };
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// With CallerMemberName, a call from inside a property setter passes that property's name
		/// automatically. The setters in this class pass the name explicitly anyway.
		/// </summary>
		private void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		public static void NotifyStaticPropertyChanged([CallerMemberName] string propertyName = "")
		{
			// The sender is null because the change belongs to the type, not to an instance.
			StaticPropertyChanged.Invoke(null, new PropertyChangedEventArgs(propertyName));
		}
		#endregion

		#region Properties
		public static Common.AECObjects.AECMergeDatabase aecdb { get; set; }

		public static LabelSettings labelSettings { get; set; }

		public static string Mode
		{
			get { return mode; }
			set
			{
				mode = value;
				NotifyStaticPropertyChanged("Mode");
			}
		}

		public static ObservableCollection<string> CbAlignmentCollection
		{
			get { return cbAlignmentCollection; }
			set
			{
				cbAlignmentCollection = value;
				NotifyStaticPropertyChanged("CbAlignmentCollection");
			}
		}

		public static ObservableCollection<string> PanelOnlyPayItems
		{
			get { return panelonlypayitems; }
			set
			{
				panelonlypayitems = value;
				NotifyStaticPropertyChanged("PanelOnlyPayItems");
			}
		}

		public static ObservableCollection<SignAssembly> Assemblies
		{
			get { return assemblies; }
			set
			{
				assemblies = value;
				NotifyStaticPropertyChanged("Assemblies");
			}
		}

		/// <summary>
		/// Assigning here notifies bindings. SetCurAssembly changes the same field silently.
		/// </summary>
		public static SignAssembly CurAssembly
		{
			get { return curAssembly; }
			set
			{
				curAssembly = value;
				NotifyStaticPropertyChanged("CurAssembly");
			}
		}

		public static SignPanel CurPanel
		{
			get { return curPanel; }
			set
			{
				curPanel = value;
				NotifyStaticPropertyChanged("CurPanel");
			}
		}

		public double PanelRotation
		{
			get { return panelRotation; }
			set
			{
				panelRotation = value;
				NotifyPropertyChanged("PanelRotation");
			}
		}

		/// <summary>
		/// Created on first read with 0, 90, 180 and 270. These are the only angles for which
		/// CloneBlock computes a non-zero rotation. Setting a new list replaces the defaults and
		/// notifies bindings.
		/// </summary>
		public static ObservableCollection<double> PanelRotations
		{
			get
			{
				if (panelRotations == null)
				{
					panelRotations = new ObservableCollection<double>();
					panelRotations.Add(0);
					panelRotations.Add(90);
					panelRotations.Add(180);
					panelRotations.Add(270);
				}

				return panelRotations;
			}
			set
			{
				panelRotations = value;
				NotifyStaticPropertyChanged("PanelRotations");
			}
		}

		/// <summary>
		/// This is the horizontal space between neighbouring panels in a row in
		/// UpdateSignAssemblyLayout, even though it reads the vertical-spacing setting.
		/// </summary>
		private static double GapWidth
		{
			get { return Settings.Default.userAssemblyLayoutSpacingVertical; }
		}

		/// <summary>
		/// Added above and below each row in UpdateSignAssemblyLayout, so two adjacent rows end up
		/// two GapHeight apart. It reads the horizontal-spacing setting.
		/// </summary>
		private static double GapHeight
		{
			get { return Settings.Default.userAssemblyLayoutSpacingHorizontal; }
		}

		/// <summary>
		/// Extra vertical space inserted once between the last back row and the first front row.
		/// </summary>
		private static double GapFrontBack
		{
			get { return Settings.Default.userAssemblyLayoutSpacingFrontBack; }
		}
		#endregion

		/// <summary>
		/// Building any instance replaces the shared static Assemblies collection with an empty one
		/// and notifies bindings, so existing assemblies are dropped.
		/// </summary>
		public PeltelinSigns()
		{
			Assemblies = new ObservableCollection<SignAssembly>();
		}

		/// <summary>
		/// Unlike the CurAssembly setter, this raises no StaticPropertyChanged, so bound controls
		/// are not told about the change.
		/// </summary>
		public static void SetCurAssembly(SignAssembly signAssembly)
		{
			curAssembly = signAssembly;
		}

		#region AddToDatabase

		/// <summary>
		/// Resolves which library file holds the panel's block, clones it into db through
		/// CloneBlock and then hands the new reference to DimensionCmds.AddBlock. Guide-sign
		/// classes, as reported by appSettings.UseGuideSign, always come from the single
		/// userCustomGuide drawing. Every other class comes from userPanelBlockFolder joined
		/// directly to BlockLibrary. An empty block name, a missing library or a file that does not
		/// exist gives ObjectId.Null before anything is cloned.
		/// </summary>
		internal static ObjectId AddSignPanelToDatabase(SignPanel panel, bool rotate, Database db)
		{
			try
			{
				if (panel == null)
					return ObjectId.Null;

				string library = panel.BlockLibrary;
				string path = string.Empty;

				if (string.IsNullOrEmpty(panel.BlockName))
					return ObjectId.Null;

				if (appSettings.UseGuideSign(panel.PanelClass))
					path = Settings.Default.userCustomGuide;
				else
				{
					if (string.IsNullOrWhiteSpace(library))
						return ObjectId.Null;

					// The folder and library strings are concatenated with no separator inserted,
					// so the folder setting has to end with its own path separator.
					path = Settings.Default.userPanelBlockFolder + library;
				}

				if (!File.Exists(path))
					return ObjectId.Null;

				// CloneBlock returns ObjectId.Null on failure, and that Null is still passed on to
				// DimensionCmds.AddBlock before it is returned.
				ObjectId id = CloneBlock(panel, path, rotate, db);
				DimensionCmds.AddBlock(id, panel, db);
				return id;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("AddSignPanelToDatabase - AddSignPanelToDatabase: " + ex.Message);
			}

			return ObjectId.Null;
		}

		/// <summary>
		/// Reads the library drawing into a side database and copies the named block definition
		/// into db. It then inserts one reference in db's model space, centred on the panel's
		/// BlockPlacementPoint, and rotates it as requested. The returned id belongs to db, not to
		/// the library.
		/// </summary>
		internal static ObjectId CloneBlock(SignPanel panel, string libraryPath, bool rotate, Database db)
		{
			try
			{
				using (Database libDb = new Database(false, true))
				{
					// The final true argument lets AutoCAD try to recover a damaged file while
					// reading. Read-share mode lets other processes keep reading the library at
					// the same time.
					libDb.ReadDwgFile(libraryPath, FileOpenMode.OpenForReadAndReadShare, true, null);

					using (Transaction trans = libDb.TransactionManager.StartOpenCloseTransaction())
					{
						using (BlockTable libTable = (BlockTable)trans.GetObject(libDb.BlockTableId, OpenMode.ForRead))
						{
							// The indexer throws when BlockName is not defined in the library, and
							// the outer catch then logs and returns Null.
							using (BlockTableRecord libRecord = (BlockTableRecord)trans.GetObject(libTable[panel.BlockName], OpenMode.ForRead))
							{
								ObjectIdCollection ids = new ObjectIdCollection();
								ids.Add(libRecord.ObjectId);
								// DuplicateRecordCloning.Ignore keeps any definition db already
								// has under the same name. A second panel using the same block
								// therefore reuses the first copy instead of replacing it.
								libDb.WblockCloneObjects(ids, db.BlockTableId, new IdMapping(), DuplicateRecordCloning.Ignore, false);

								using (BlockTable table = (BlockTable)trans.GetObject(db.BlockTableId, OpenMode.ForRead))
								{
									using (BlockTableRecord modelSpace = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForWrite))
									{
										// The reference starts at the origin so that its extents
										// can be measured before it is moved to its real position.
										using (BlockReference br = new BlockReference(new Point3d(0, 0, 0), table[panel.BlockName]))
										{
											// Annotative blocks get the active drawing's current
											// annotation scale as a context. In previews, SetScale
											// has already copied that scale into db.
											if (br.Annotative == AnnotativeStates.True)
												br.AddContext(Active.Database.Cannoscale);

											if (br.Bounds.HasValue)
											{
												Extents3d extents = br.GeometricExtents;
												// Moves the reference so the centre of its extents
												// lands on the placement point. Example: extents X
												// 2..8 at the origin have centre 5, so a placement X
												// of 10 gives position X 5, and the block then spans
												// 7..13, centred on 10.
												br.Position = new Point3d(panel.BlockPlacementPoint.X - (extents.MaxPoint.X + extents.MinPoint.X) / 2, panel.BlockPlacementPoint.Y - (extents.MaxPoint.Y + extents.MinPoint.Y) / 2, 0);
											}

											Extents3d placed = br.GeometricExtents;
											// The centre is measured again after the move and is
											// the pivot for both rotations below, so rotating
											// never shifts the panel off its placement point.
											Point3d centerPoint = new Point3d((placed.MaxPoint.X + placed.MinPoint.X) / 2, (placed.MaxPoint.Y + placed.MinPoint.Y) / 2, 0);

											if (rotate)
												br.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, centerPoint));

											// Rotation values within 1e-7 of zero skip this block.
											// Only 90, 180 and 270 (each within 1e-7) map to an
											// angle; any other positive value leaves angle at 0
											// and the transform changes nothing.
											if (panel.PanelRotation > 1e-7)
											{
												double angle = 0;

												if (Math.Abs(panel.PanelRotation - 270) < 1e-7)
													angle = 3 * Math.PI / 2;

												if (Math.Abs(panel.PanelRotation - 180) < 1e-7)
													angle = Math.PI;

												if (Math.Abs(panel.PanelRotation - 90) < 1e-7)
													angle = Math.PI / 2;

												// Matrix3d.Rotation turns counter-clockwise about
												// +Z, so 90 degrees becomes PI/2 radians
												// counter-clockwise around the panel centre.
												br.TransformBy(Matrix3d.Rotation(angle, Vector3d.ZAxis, centerPoint));
											}

											// The entity must be appended to model space and
											// registered with the transaction before Commit, or it
											// is not kept in db.
											modelSpace.AppendEntity(br);
											trans.AddNewlyCreatedDBObject(br, true);
											trans.Commit();
											return br.Id;
										}
									}
								}
							}
						}
					}
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("AddSignPanelToDatabase - CloneBlock: " + ex.Message);
			}

			return ObjectId.Null;
		}

		/// <summary>
		/// Clones the post block named by post.BlockName from the userPostBlockLib drawing into db,
		/// then sets the post's properties and its mounting layer through CADProperties. It returns
		/// ObjectId.Null when the library setting or block name is blank, the file does not exist,
		/// or the clone fails.
		/// </summary>
		internal static ObjectId AddSignPostToDatabase(SignPost post, Database db)
		{
			try
			{
				if (string.IsNullOrWhiteSpace(Settings.Default.userPostBlockLib) || string.IsNullOrWhiteSpace(post.BlockName))
					return ObjectId.Null;

				// Any document open in the editor whose name equals the library path is closed and
				// its unsaved changes are discarded before the file is read from disk. The name
				// comparison ignores case.
				foreach (Document doc in Active.DocumentManager)
				{
					if (string.Equals(doc.Name, Settings.Default.userPostBlockLib, StringComparison.InvariantCultureIgnoreCase))
					{
						doc.CloseAndDiscard();
						break;
					}
				}

				if (!File.Exists(Settings.Default.userPostBlockLib))
					return ObjectId.Null;

				ObjectId id = CloneBlock(post, db);

				if (id.IsNull)
					return ObjectId.Null;

				// The layer comes from appSettings.GetMountingLayer for the post's Mounting value,
				// and post.State is passed with it.
				CADProperties.SetEntityProperties(id, false, post.State, appSettings.GetMountingLayer(post.Mounting), db);
				return id;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("AddSignPostToDatabase - AddSignPostToDatabase: " + ex.Message);
			}

			return ObjectId.Null;
		}

		/// <summary>
		/// Unlike the panel overload, this one does not move the block after insertion: the post
		/// reference stays at the origin of db's model space. The transaction is started on the
		/// active drawing's manager, while the library reads use their own transaction.
		/// </summary>
		internal static ObjectId CloneBlock(SignPost post, Database db)
		{
			try
			{
				using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Database libDb = new Database(false, false);
					// The null-conditional on LockDocument lets the using block run with no lock
					// when no document wraps libDb.
					Document libDoc = Application.DocumentManager.GetDocument(libDb);

					using (libDoc?.LockDocument())
					{
						libDb.ReadDwgFile(Settings.Default.userPostBlockLib, FileOpenMode.OpenForReadAndReadShare, true, null);

						using (Transaction libTrans = libDb.TransactionManager.StartOpenCloseTransaction())
						{
							BlockTable libTable = (BlockTable)libTrans.GetObject(libDb.BlockTableId, OpenMode.ForRead);

							// A missing block name commits both transactions and returns Null, so
							// nothing is inserted into db.
							if (!libTable.Has(post.BlockName))
							{
								libTrans.Commit();
								trans.Commit();
								return ObjectId.Null;
							}

							BlockTableRecord libRecord = (BlockTableRecord)libTrans.GetObject(libTable[post.BlockName], OpenMode.ForRead);
							ObjectIdCollection ids = new ObjectIdCollection();
							ids.Add(libRecord.ObjectId);
							// Ignore again keeps an existing definition in db, so repeated
							// previews of the same post reuse it.
							libDb.WblockCloneObjects(ids, db.BlockTableId, new IdMapping(), DuplicateRecordCloning.Ignore, false);
							libTrans.Commit();
						}
					}

					BlockTable table = (BlockTable)trans.GetObject(db.BlockTableId, OpenMode.ForRead);
					BlockTableRecord modelSpace = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
					// The table indexer finds the definition the clone just added, or the one db
					// already held.
					BlockReference br = new BlockReference(new Point3d(0, 0, 0), table[post.BlockName]);
					modelSpace.AppendEntity(br);
					trans.AddNewlyCreatedDBObject(br, true);
					trans.Commit();
					return br.Id;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("AddSignPostToDatabase - CloneBlock: " + ex.Message);
			}

			return ObjectId.Null;
		}
		#endregion

		#region Preview

		/// <summary>
		/// Lays out the assembly and draws all of its panels into a fresh in-memory drawing, then
		/// renders that drawing to a width-by-height bitmap. Returns null for a null assembly, an
		/// assembly with no panels, or any failure. UpdateSignAssemblyLayout runs first so each
		/// panel's BlockPlacementPoint is set before insertion, and it writes those points onto the
		/// assembly's panels.
		/// </summary>
		internal static BitmapImage BuildPreview(SignAssembly assembly, int width, int height)
		{
			try
			{
				if (assembly == null || assembly.Panels.Count == 0)
					return null;

				// The true argument builds a default drawing with its own tables and model space.
				// The database is disposed when preview building ends, and only the bitmap
				// survives.
				using (Database db = new Database(true, false))
				{
					Document doc = Application.DocumentManager.GetDocument(db);

					using (doc.LockDocument())
					{
						using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
						{
							//build preview drawing
							SetScale(db);
							// SetScale and CloneLayers must run before panels are inserted, so
							// annotative blocks find the current scale and the cloned blocks land
							// on the active drawing's layers.
							CloneLayers(db);
							UpdateSignAssemblyLayout(assembly);

							foreach (SignPanel sp in assembly.Panels)
								AddSignPanelToDatabase(sp, !sp.Front, db);

							BitmapImage bi = CreateImage(width, height, db, doc);

							trans.Commit();
							return bi;
						}
					}
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("BuildPreviewDrawing - BuildPreview: " + ex.Message);
				return null;
			}
		}

		/// <summary>
		/// Previews one panel at its current BlockPlacementPoint without running the layout. Only
		/// PanelRotation is applied, never the back-panel half turn. Returns null when the panel is
		/// null or has no block name.
		/// </summary>
		internal static BitmapImage BuildPreview(SignPanel panel, int width, int height)
		{
			try
			{
				if (panel == null || string.IsNullOrWhiteSpace(panel.BlockName))
					return null;

				using (Database db = new Database(true, false))
				{
					Document doc = Application.DocumentManager.GetDocument(db);

					using (doc.LockDocument())
					{
						SetScale(db);
						CloneLayers(db);
						AddSignPanelToDatabase(panel, false, db);
						BitmapImage bi = CreateImage(width, height, db, doc);
						return bi;
					}
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("BuildPreviewDrawing - BuildPreview: " + ex.Message);
				return null;
			}
		}

		/// <summary>
		/// Previews one post by cloning its block into a fresh drawing. Returns null for a null
		/// post or blank block name. The post lands at the origin, and CreateImage frames whatever
		/// extents it has.
		/// </summary>
		internal static BitmapImage BuildPreview(SignPost post, int width, int height)
		{
			try
			{
				if (post == null || string.IsNullOrWhiteSpace(post.BlockName))
					return null;

				using (Database db = new Database(true, false))
				{
					Document doc = Application.DocumentManager.GetDocument(db);

					using (doc.LockDocument())
					{
						SetScale(db);
						CloneLayers(db);
						AddSignPostToDatabase(post, db);
						BitmapImage bi = CreateImage(width, height, db, doc);
						return bi;
					}
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("BuildPreviewDrawing - BuildPreview: " + ex.Message);
				return null;
			}
		}

		/// <summary>
		/// Copies every layer table record of the active drawing into db's layer table. Ignore
		/// keeps layers db already has, such as the default layers a new drawing starts with.
		/// </summary>
		private static void CloneLayers(Database db)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					ObjectIdCollection blockIds = new ObjectIdCollection();
					LayerTable lyrTbl = trans.GetObject(acApp.DocumentManager.MdiActiveDocument.Database.LayerTableId, OpenMode.ForRead) as LayerTable;

					foreach (ObjectId objId in lyrTbl)
					{
						blockIds.Add(objId);
					}

					if (blockIds.Count == 0)
						return;

					acApp.DocumentManager.MdiActiveDocument.Database.WblockCloneObjects(blockIds, db.LayerTableId, new IdMapping(), DuplicateRecordCloning.Ignore, false);

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("BuildPreviewDrawing - CloneLayers: " + ex.Message);
			}
		}

		/// <summary>
		/// Frames every block reference in db's current space and renders it through an off-screen
		/// graphics device into a BMP-backed, frozen BitmapImage. Returns null when no reference
		/// has extents to frame, or on any failure.
		/// </summary>
		private static BitmapImage CreateImage(int width, int height, Database db, Document doc)
		{
			try
			{
				using (Transaction tr = db.TransactionManager.StartOpenCloseTransaction())
				{
					BlockTableRecord btr = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForRead);
					Extents3d extents = new Extents3d();
					bool hasExtents = false;

					foreach (ObjectId id in btr)
					{
						// Only INSERT entities, meaning block references, count toward the framed
						// area; other entity types are ignored when zooming.
						if (id.ObjectClass.DxfName != "INSERT")
							continue;
						else
						{
							BlockReference br = (BlockReference)tr.GetObject(id, OpenMode.ForRead);
							
							if (br.Bounds.HasValue) 
							{
								// The first reference with bounds seeds the extents and later ones
								// widen them. Example: references spanning X 0..4 and 6..10 give a
								// combined X range of 0..10.
								if (hasExtents)
									extents.AddExtents(br.GeometricExtents);
								else
									extents = br.GeometricExtents;
								hasExtents = true;
							}
						}
					}

					// Inverted extents, with max X below min X, mean there is nothing usable to
					// frame, so no image is built.
					if (extents.MaxPoint.X < extents.MinPoint.X)
					{
						tr.Commit();
						return null;
					}

					using (Autodesk.AutoCAD.GraphicsSystem.View acView = new Autodesk.AutoCAD.GraphicsSystem.View())
					{
						Autodesk.AutoCAD.GraphicsSystem.KernelDescriptor kern = new Autodesk.AutoCAD.GraphicsSystem.KernelDescriptor();
						// The graphics kernel is requested with the "3D Drawing" capability before
						// the off-screen device is created from it.
						kern.addRequirement(Autodesk.AutoCAD.UniqueString.Intern("3D Drawing"));
						Autodesk.AutoCAD.GraphicsSystem.GraphicsKernel kernel = Autodesk.AutoCAD.GraphicsSystem.Manager.AcquireGraphicsKernel(kern);

						using (Autodesk.AutoCAD.GraphicsSystem.Device acDevice = doc.GraphicsManager.CreateAutoCADOffScreenDevice(kernel))
						{
							// The device size sets the pixel size of the snapshot, which is taken
							// over the same width-by-height rectangle below.
							acDevice.OnSize(new System.Drawing.Size(width, height));
							acDevice.DeviceRenderType = Autodesk.AutoCAD.GraphicsSystem.RendererType.Default;
							acDevice.BackgroundColor = System.Drawing.Color.Black;
							acView.SetView(new Point3d(0.0, 100.0, 0.0), new Point3d(0.0, 0.0, 0.0), new Vector3d(0.0, 0.0, 1.0), 1000.0, 1000.0);
							acDevice.Add(acView);
							acDevice.Update();

							using (Autodesk.AutoCAD.GraphicsSystem.Model acCurModel = doc.GraphicsManager.CreateAutoCADModel(kernel))
							{
								//Add the new Model to the View
								acView.Add(btr, acCurModel);
								// ZoomExtents fits the view to the combined block extents, so the
								// whole assembly fills the image whatever its size in drawing
								// units.
								acView.ZoomExtents(extents.MinPoint, extents.MaxPoint);

								//Create a snapshot of the image, redrawing the entities
								Rectangle bounds = new Rectangle(0, 0, width, height);
								Bitmap bmp = acView.GetSnapshot(bounds);

								using (var ms = new MemoryStream())
								{
									bmp.Save(ms, ImageFormat.Bmp);
									ms.Position = 0;

									var res = new BitmapImage();
									res.BeginInit();
									res.StreamSource = ms;
									// OnLoad makes EndInit read the whole stream at once, so the
									// image stays valid after the MemoryStream is disposed at the
									// end of the using block. Freeze then makes it read-only and
									// usable from other threads.
									res.CacheOption = BitmapCacheOption.OnLoad;
									res.EndInit();
									res.Freeze();
									tr.Commit();

									return res;
								}
							}
						}
					}
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("BuildPreviewDrawing - CreateImage: " + ex.Message);
				return null;
			}
		}
		#endregion


		#region DrawingWork

		//assembly name from alignment
		internal static string GetAlignmentName(ObjectId id)
		{
			// Opens the id as a Civil 3D Alignment and returns its name. A wrong object type or a
			// bad id throws and becomes an empty string.
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Alignment align = (Alignment)trans.GetObject(id, OpenMode.ForRead);
					string res = align.Name;
					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetAlignmentName: " + ex.Message);
				return string.Empty;
			}
		}

		//assembly name from signs
		internal static string GetAlignmentNameFromSign(ObjectId id)
		{
			// The sign's "Alignment" xrecord holds the alignment handle as hexadecimal text in its
			// first value. The handle is resolved in the active drawing, and an empty string comes
			// back when the record or alignment is missing or erased.
			try
			{
				if (!ContainsXrecord(id, "Alignment"))
					return string.Empty;

				TypedValue[] values = GetXrecordValues(id, "Alignment");
				// The text is parsed in base 16. Example: "1A3" becomes handle 419. Text that is
				// not hexadecimal throws, and the catch returns an empty string.
				Handle handle = new Handle(System.Convert.ToInt64(values[0].Value.ToString(), 16));
				ObjectId alignmentId = ObjectId.Null;
				acApp.DocumentManager.MdiActiveDocument.Database.TryGetObjectId(handle, out alignmentId);

				if (alignmentId.IsNull || !alignmentId.IsValid || alignmentId.IsErased || alignmentId.IsEffectivelyErased)
					return string.Empty;

				return GetAlignmentName(alignmentId);
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetAlignmentNameFromSign: " + ex.Message);
				return string.Empty;
			}
		}

		/// <summary>
		/// Looks up the xref graph node whose name matches the block reference and returns the id
		/// of its block table record. Returns Null when the id is null or invalid or when no node
		/// matches.
		/// </summary>
		internal static ObjectId GetXrefBlockTableRecord(ObjectId xrefId)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					if (xrefId.IsNull || !xrefId.IsValid)
					{
						trans.Commit();
						return ObjectId.Null;
					}

					XrefGraphNode node = GetXrefNode(xrefId);

					if (node == null)
					{
						trans.Commit();
						return ObjectId.Null;
					}

					// The true argument opens the record even if it is erased, so an erased
					// record's id is still returned.
					BlockTableRecord xref = (BlockTableRecord)trans.GetObject(node.BlockTableRecordId, OpenMode.ForRead, true);
					ObjectId res = xref.Id;
					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetXrefBlockTableRecord: " + ex.Message);
				return ObjectId.Null;
			}
		}

		/// <summary>
		/// Resolves an object inside an attached xref. The xref reference is found by its handle in
		/// the active drawing, then the child handle is looked up in that xref's own database. Null
		/// is returned when either step fails.
		/// </summary>
		internal static ObjectId GetXrefChildId(Handle xrefHandle, Handle childHandle)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					ObjectId xrefId = ObjectId.Null;
					acApp.DocumentManager.MdiActiveDocument.Database.TryGetObjectId(xrefHandle, out xrefId);

					if (xrefId.IsNull || !xrefId.IsValid || xrefId.IsErased || xrefId.IsEffectivelyErased)
					{
						trans.Commit();
						return ObjectId.Null;
					}

					Database xrefDb = GetXrefDatabase(xrefId);

					if (xrefDb == null)
					{
						trans.Commit();
						return ObjectId.Null;
					}

					ObjectId res = ObjectId.Null;
					xrefDb.TryGetObjectId(childHandle, out res);

					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetXrefChildId: " + ex.Message);
				return ObjectId.Null;
			}
		}

		/// <summary>
		/// Thin wrapper over GetXrefNode that returns the node's database, or null when no node
		/// matches.
		/// </summary>
		internal static Database GetXrefDatabase(ObjectId xrefId)
		{
			try
			{
				XrefGraphNode node = GetXrefNode(xrefId);

				if (node == null)
					return null;

				return node.Database;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetXrefDatabase: " + ex.Message);
				return null;
			}
		}

		/// <summary>
		/// Compares the reference's block name with each node name in the host drawing's xref graph
		/// and returns the first match. A graph with no matching name gives null. The xref id is
		/// opened even if erased, so erased references are still matched by name.
		/// </summary>
		internal static XrefGraphNode GetXrefNode(ObjectId xrefId)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					BlockReference br = (BlockReference)trans.GetObject(xrefId, OpenMode.ForRead, true);
					// The true argument asks for the graph including nested xrefs, so nested nodes
					// are matched by name as well.
					XrefGraph xrefGraph = acApp.DocumentManager.MdiActiveDocument.Database.GetHostDwgXrefGraph(true);

					for (int iGph = 0; iGph < xrefGraph.NumNodes; iGph++)
					{
						XrefGraphNode node = xrefGraph.GetXrefNode(iGph);

						if (node.Name == br.Name)
						{
							trans.Commit();
							return node;
						}
					}

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetXrefNode: " + ex.Message);
			}

			return null;
		}

		/// <summary>
		/// Collects model-space block references whose "Panel" xrecord names this assembly. The
		/// comparison is exact and case-sensitive. Returns an empty list when none match, but null
		/// on failure.
		/// </summary>
		public static List<ObjectId> GetAssemblyPanelIds(string assemblyName)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					List<ObjectId> res = new List<ObjectId>();

					using (BlockTable table = (BlockTable)trans.GetObject(acApp.DocumentManager.MdiActiveDocument.Database.BlockTableId, OpenMode.ForRead))
					{
						using (BlockTableRecord record = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForRead))
						{
							foreach (ObjectId id in record)
							{
								if (id.ObjectClass.DxfName != "INSERT")
									continue;
								else
								{
									if (!ContainsXrecord(id, "Panel"))
										continue;

									if (assemblyName != GetPanelAssemblyNameXrecord(id))
										continue;

									res.Add(id);
								}
							}

							trans.Commit();
							return res;
						}
					}
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetAssemblyPanelIds: " + ex.Message);
				return null;
			}
		}

		/// <summary>
		/// Returns the first model-space block reference whose "Post" xrecord names this assembly,
		/// or Null when none does. Only one post is expected per assembly, and any further matches
		/// are not seen.
		/// </summary>
		public static ObjectId GetAssemblyPostId(string assemblyName)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					using (BlockTable table = (BlockTable)trans.GetObject(acApp.DocumentManager.MdiActiveDocument.Database.BlockTableId, OpenMode.ForRead))
					{
						using (BlockTableRecord record = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForRead))
						{
							foreach (ObjectId id in record)
							{
								if (id.ObjectClass.DxfName != "INSERT")
									continue;
								else
								{
									if (!ContainsXrecord(id, "Post"))
										continue;

									if (assemblyName != GetPostAssemblyNameXrecord(id))
										continue;

									trans.Commit();
									return id;
								}
							}
						}
					}

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetAssemblyPostId: " + ex.Message);
			}

			return ObjectId.Null;
		}
		#endregion


		#region Drawing

		/// <summary>
		/// Shows a modeless message window that follows the cursor and closes itself after three
		/// seconds. Any message still showing is closed first, so only the newest is visible.
		/// </summary>
		public static void DisplayMessage(string message, bool success)
		{
			try
			{
				timerMessage.Stop();
				CloseMessageWindow();

				windowMessage = new WindowMessage(message, success);
				Application.ShowModelessWindow(windowMessage);
				// Removing MoveEvent before adding it keeps the handler from being attached twice
				// across repeated calls. DoNothing is attached around that swap and detached
				// afterwards, so the net change is MoveEvent attached once.
				Active.Editor.PointMonitor += new PointMonitorEventHandler(DoNothing);
				Active.Editor.PointMonitor -= new PointMonitorEventHandler(MoveEvent);
				Active.Editor.PointMonitor += new PointMonitorEventHandler(MoveEvent);
				Active.Editor.PointMonitor -= new PointMonitorEventHandler(DoNothing);

				// Each call restarts the timer, so a new message gets a full three seconds from
				// the moment it appears.
				timerMessage.Interval = TimeSpan.FromMilliseconds(3000);
				timerMessage.Tick += new EventHandler(MoveEventEnd);
				timerMessage.Start();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - DisplayMessage: " + ex.Message);
			}
		}

		/// <summary>
		/// Runs on every cursor movement reported by the editor and repositions the message window.
		/// CloseMessageWindow detaches it before clearing windowMessage.
		/// </summary>
		private static void MoveEvent(object sender, PointMonitorEventArgs e)
		{
			windowMessage.Move();
		}

		/// <summary>
		/// Timer tick handler: closes the message and stops the timer that raised it, so it does
		/// not fire again until DisplayMessage restarts it.
		/// </summary>
		private static void MoveEventEnd(object sender, EventArgs e)
		{
			try
			{
				CloseMessageWindow();
				DispatcherTimer dt = (DispatcherTimer)sender;
				dt.Stop();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - MoveEventEnd: " + ex.Message);
			}
		}

		/// <summary>
		/// MoveEvent is detached before the window is closed and the field set to null, so later
		/// cursor movement does not call Move on a closed window.
		/// </summary>
		private static void CloseMessageWindow()
		{
			try
			{
				Active.Editor.PointMonitor += new PointMonitorEventHandler(DoNothing);
				Active.Editor.PointMonitor -= new PointMonitorEventHandler(MoveEvent);
				Active.Editor.PointMonitor -= new PointMonitorEventHandler(DoNothing);

				if (windowMessage != null)
				{
					windowMessage.Close();
					windowMessage = null;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - CloseMessageWindow: " + ex.Message);
			}
		}

		/// <summary>
		/// Returns the entity's handle, or a default Handle when the id cannot be opened as an
		/// entity.
		/// </summary>
		public static Handle GetHandle(ObjectId id)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Entity ent = (Entity)trans.GetObject(id, OpenMode.ForRead);
					Handle res = ent.Handle;
					trans.Commit();

					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetHandle: " + ex.Message);
			}

			return new Handle();
		}

		/// <summary>
		/// Returns every key of the entity's extension dictionary, or an empty list when it has
		/// none. Unlike most methods here it has no catch, so a bad id throws to the caller.
		/// </summary>
		public static List<string> GetPropertyNames(ObjectId id)
		{
			List<string> res = new List<string>();

			using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
			{
				Entity ent = (Entity)trans.GetObject(id, OpenMode.ForRead, true);
				ObjectId extDictId = ent.ExtensionDictionary;

				if (extDictId.IsNull || !extDictId.IsValid)
				{
					trans.Commit();
					return res;
				}

				DBDictionary extDict = (DBDictionary)trans.GetObject(extDictId, OpenMode.ForRead, true);

				foreach (DBDictionaryEntry e in extDict)
				{
					res.Add(e.Key);
				}

				trans.Commit();
			}

			return res;
		}

		/// <summary>
		/// A panel must carry exactly the two keys Connector and Panel. Example: an entity that
		/// also has a PostCombined record has three keys and is not treated as a panel here.
		/// </summary>
		public bool IsPanel(ObjectId id)
		{
			List<string> names = GetPropertyNames(id);
			return names.Count == 2 && names.Contains("Connector") && names.Contains("Panel");
		}

		/// <summary>
		/// Only an entity whose extension dictionary holds the single key Connector qualifies.
		/// </summary>
		public bool IsConnector(ObjectId id)
		{
			List<string> names = GetPropertyNames(id);
			return names.Count == 1 && names.Contains("Connector");
		}

		/// <summary>
		/// A post must carry exactly the three keys Alignment, Connector and Post, and no others.
		/// </summary>
		public bool IsPost(ObjectId id)
		{
			List<string> names = GetPropertyNames(id);
			return names.Count == 3 && names.Contains("Alignment") && names.Contains("Connector") && names.Contains("Post");
		}

		/// <summary>
		/// Reports whether the entity's extension dictionary has an entry with this key. It opens
		/// the entity even if erased, and returns false when there is no dictionary or on any
		/// error.
		/// </summary>
		public static bool ContainsXrecord(ObjectId id, string xrecordName)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Entity ent = (Entity)trans.GetObject(id, OpenMode.ForRead, true);
					ObjectId extDictId = ent.ExtensionDictionary;

					if (extDictId.IsNull || !extDictId.IsValid)
					{
						trans.Commit();
						return false;
					}

					DBDictionary extDict = (DBDictionary)trans.GetObject(extDictId, OpenMode.ForRead, true);

					if (!extDict.Contains(xrecordName))
					{
						trans.Commit();
						return false;
					}

					trans.Commit();
					return true;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - ContainsXrecord: " + ex.Message);
			}

			return false;
		}

		/// <summary>
		/// Follows a Civil 3D label's "Sign" xrecord back to its sign. The first value is read as
		/// hexadecimal handle text and resolved in the active drawing. A label without the
		/// dictionary or record throws, and the method returns Null.
		/// </summary>
		public static ObjectId GetLabelSign(ObjectId labelId)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Autodesk.Civil.DatabaseServices.Label label = (Autodesk.Civil.DatabaseServices.Label)trans.GetObject(labelId, OpenMode.ForRead);
					ObjectId extDictId = label.ExtensionDictionary;
					DBDictionary dict = (DBDictionary)trans.GetObject(extDictId, OpenMode.ForRead);
					Xrecord xrec = (Xrecord)trans.GetObject(dict.GetAt("Sign"), OpenMode.ForRead);
					TypedValue[] values = xrec.Data.AsArray();
					Handle handle = new Handle(System.Convert.ToInt64(values[0].Value.ToString(), 16));
					ObjectId id = ObjectId.Null;
					acApp.DocumentManager.MdiActiveDocument.Database.TryGetObjectId(handle, out id);
					trans.Commit();
					return id;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetLabelSign: " + ex.Message);
			}
			return ObjectId.Null;
		}

		/// <summary>
		/// Treats the text as a tick count. Empty, non-numeric or out-of-range text falls back to
		/// the current time. Example: "0" gives DateTime.MinValue, while a negative count throws in
		/// the DateTime constructor and is caught, giving now.
		/// </summary>
		public static DateTime GetDate(string dateString)
		{
			try
			{
				if (string.IsNullOrWhiteSpace(dateString))
					return DateTime.Now;

				long num = 0;

				if (!long.TryParse(dateString, out num))
					return DateTime.Now;

				return new DateTime(num);
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetDate: " + ex.Message);
			}

			return DateTime.Now;
		}

		/// <summary>
		/// Returns the named xrecord's values as an array, or null when the entity has no extension
		/// dictionary or no such entry. Many callers index element 0 directly and rely on their own
		/// catch for the null case.
		/// </summary>
		public static TypedValue[] GetXrecordValues(ObjectId entId, string xrecordName)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Entity ent = (Entity)trans.GetObject(entId, OpenMode.ForRead, true);
					ObjectId extDictId = ent.ExtensionDictionary;

					if (extDictId.IsNull || !extDictId.IsValid)
					{
						trans.Commit();
						return null;
					}

					DBDictionary extDict = (DBDictionary)trans.GetObject(extDictId, OpenMode.ForRead);

					if (!extDict.Contains(xrecordName))
					{
						trans.Commit();
						return null;
					}

					Xrecord xrec = (Xrecord)trans.GetObject(extDict.GetAt(xrecordName), OpenMode.ForRead);
					ResultBuffer resultValues = xrec.Data;
					trans.Commit();
					return resultValues.AsArray();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetXrecordValues: " + ex.Message);
			}
			return null;
		}

		/// <summary>
		/// Erases the named xrecord and removes its key from the entity's extension dictionary.
		/// Nothing happens when the dictionary or the key is missing. The entity is opened for
		/// write, so a locked layer or an unlocked document makes it fail and log.
		/// </summary>
		public static void RemoveXrecord(ObjectId id, string recordName)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Entity ent = (Entity)trans.GetObject(id, OpenMode.ForWrite);
					ObjectId extDictId = ent.ExtensionDictionary;

					if (extDictId.IsNull)
					{
						trans.Commit();
						return;
					}

					DBDictionary extDict = (DBDictionary)trans.GetObject(extDictId, OpenMode.ForWrite);

					if (!extDict.Contains(recordName))
					{
						trans.Commit();
						return;
					}

					Xrecord rec = (Xrecord)trans.GetObject(extDict.GetAt(recordName), OpenMode.ForWrite);
					rec.Erase();
					extDict.Remove(recordName);
					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - RemoveXrecord: " + ex.Message);
			}
		}

		/// <summary>
		/// Wraps the values in a ResultBuffer in their given order and delegates to the buffer
		/// overload.
		/// </summary>
		internal static void AddXrecord(ObjectId id, string recordName, TypedValue[] values)
		{
			ResultBuffer buffer = new ResultBuffer();

			foreach (TypedValue tv in values)
				buffer.Add(tv);

			AddXrecord(id, recordName, buffer);
		}

		/// <summary>
		/// Writes the buffer as a new xrecord under recordName. The extension dictionary is created
		/// first when the entity has none. Any existing record of that name is erased and removed,
		/// so the write always replaces the record rather than merging with it.
		/// </summary>
		internal static void AddXrecord(ObjectId id, string recordName, ResultBuffer buffer)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Entity ent = (Entity)trans.GetObject(id, OpenMode.ForWrite);
					ObjectId extDictId = ent.ExtensionDictionary;
					DBDictionary extDict = null;
					Xrecord rec = null;

					if (extDictId.IsNull)
					{
						// CreateExtensionDictionary needs the entity open for write, which is why
						// it is opened ForWrite even when only the dictionary changes.
						ent.CreateExtensionDictionary();
						extDictId = ent.ExtensionDictionary;
						extDict = (DBDictionary)trans.GetObject(extDictId, OpenMode.ForWrite);
					}
					else
					{
						extDict = (DBDictionary)trans.GetObject(extDictId, OpenMode.ForWrite);

						if (extDict.Contains(recordName))
						{
							rec = (Xrecord)trans.GetObject(extDict.GetAt(recordName), OpenMode.ForWrite);
							rec.Erase();
							extDict.Remove(recordName);
						}
					}

					rec = new Xrecord();
					rec.Data = buffer;
					extDict.SetAt(recordName, rec);
					// The new xrecord is owned by the dictionary through SetAt and must also be
					// registered with the transaction so that it persists on Commit.
					trans.AddNewlyCreatedDBObject(rec, true);

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - AddXrecord: " + ex.Message);
			}
		}

		/// <summary>
		/// Checks the records in a fixed order: Panel first, then Post, then Connector. An entity
		/// with both Panel and Post records reports the panel's assembly name. Returns false when
		/// no name is found or the name is empty.
		/// </summary>
		internal static bool GetAssemblyName(ObjectId id, out string assemblyName)
		{
			assemblyName = string.Empty;

			if (ContainsXrecord(id, "Panel"))
				assemblyName = GetPanelAssemblyNameXrecord(id);
			else if (ContainsXrecord(id, "Post"))
				assemblyName = GetPostAssemblyNameXrecord(id);
			else if (ContainsXrecord(id, "Connector"))
				assemblyName = GetConnectorAssemblyNameXrecord(id);

			return !string.IsNullOrEmpty(assemblyName);
		}

		internal static bool GetConnectorPanelAndPostIds(ObjectId id, out ObjectId panelId, out ObjectId postId)
		{
			postId = ObjectId.Null;
			panelId = ObjectId.Null;

			TypedValue[] values = GetXrecordValues(id, "Connector");

			// Slot 1 is the panel id and slot 2 is the post id, as the legacy upgrade reads them.
			if (values == null || values.Length != 3)
				return false; // exactly three values to have valid post-connector-panel group

			if ((string)values[0].Value != "connector")
				return false; // not a connector point!

			if (values[1].TypeCode != (int)DxfCode.SoftPointerId || values[2].TypeCode != (int)DxfCode.SoftPointerId)
				return false; // connector assemblies are all saved in soft pointer ids!?

			panelId = (ObjectId)values[1].Value;
			postId = (ObjectId)values[2].Value;
			return true;
		}

		/// <summary>
		/// Follows the connector to the post at its end and reports that post's assembly name. It
		/// returns an empty string when the post lacks a Post record.
		/// </summary>
		internal static string GetConnectorAssemblyNameXrecord(ObjectId connectorId)
		{
			if (!ContainsXrecord(connectorId, "Connector"))
				return string.Empty;

			List<ObjectId> connectedIds = new List<ObjectId>();
			ObjectId postId = ObjectId.Null;
			ObjectId panelId = ObjectId.Null;
			Connector.GetConnectorEnds(ref connectedIds, ref postId, ref panelId, connectorId);
			return GetPostAssemblyNameXrecord(postId);
		}

		/// <summary>
		/// The assembly name is the first value of the "Panel" xrecord. Any read failure is logged
		/// and yields an empty string.
		/// </summary>
		internal static string GetPanelAssemblyNameXrecord(ObjectId id)
		{
			try
			{
				if (!ContainsXrecord(id, "Panel"))
					return string.Empty;

				TypedValue[] values = GetXrecordValues(id, "Panel");
				return values[0].Value.ToString();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetPanelAssemblyNameXrecord: " + ex.Message);
			}
			return string.Empty;
		}

		/// <summary>
		/// Same as the panel version but reads the first value of the "Post" xrecord.
		/// </summary>
		internal static string GetPostAssemblyNameXrecord(ObjectId id)
		{
			try
			{
				if (!ContainsXrecord(id, "Post"))
					return string.Empty;

				TypedValue[] values = GetXrecordValues(id, "Post");
				return values[0].Value.ToString();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetPostAssemblyNameXrecord: " + ex.Message);
			}
			return string.Empty;
		}

		/// <summary>
		/// Lists model-space entities whose DXF class name equals type exactly. Example: "INSERT"
		/// returns every block reference. Erased or invalid ids are skipped, and null is returned
		/// on failure.
		/// </summary>
		internal static List<ObjectId> GetIds(string type)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					List<ObjectId> res = new List<ObjectId>();
					BlockTable table = (BlockTable)trans.GetObject(acApp.DocumentManager.MdiActiveDocument.Database.BlockTableId, OpenMode.ForRead);
					BlockTableRecord record = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForRead);

					foreach (ObjectId id in record)
					{
						if (id.IsNull || !id.IsValid || id.IsErased || id.IsEffectivelyErased)
							continue;

						if (id.ObjectClass.DxfName == type)
							res.Add(id);
					}

					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetIds: " + ex.Message);
				return null;
			}
		}

		/// <summary>
		/// Replaces only the first value, the assembly name, and keeps the rest of the "Panel"
		/// record as it was. Without an existing record, values is null, the write throws, and
		/// nothing is written.
		/// </summary>
		internal static void SetPanelAssemblyNameXrecord(ObjectId id, string assemblyName)
		{
			try
			{
				TypedValue[] values = GetXrecordValues(id, "Panel");
				values[0] = new TypedValue((int)DxfCode.Text, assemblyName);
				AddXrecord(id, "Panel", values);
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - SetPanelAssemblyNameXrecord: " + ex.Message);
			}
		}

		/// <summary>
		/// Same rewrite for the "PostCombined" record. All later values are kept unchanged.
		/// </summary>
		internal static void SetPostCombinedAssemblyNameXrecord(ObjectId id, string assemblyName)
		{
			try
			{
				TypedValue[] values = GetXrecordValues(id, "PostCombined");
				values[0] = new TypedValue((int)DxfCode.Text, assemblyName);
				AddXrecord(id, "PostCombined", values);
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - SetPostAssemblyNameXrecord: " + ex.Message);
			}
		}

		internal static void RemoveEnt(ObjectId id)
		{
			List<ObjectId> list = new List<ObjectId>();
			list.Add(id);
			RemoveEnt(list);
		}

		/// <summary>
		/// Erases every id inside one transaction. If any id fails to open, the exception skips
		/// Commit and the transaction rolls back, so none of them is erased.
		/// </summary>
		internal static void RemoveEnt(List<ObjectId> ids)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					foreach (ObjectId id in ids)
					{
						Entity ent = (Entity)trans.GetObject(id, OpenMode.ForWrite);
						ent.Erase();
					}

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - RemoveEnt: " + ex.Message);
			}
		}

		/// <summary>
		/// Scans model space for Civil 3D general note labels whose "Sign" xrecord holds this
		/// sign's handle as hexadecimal text. Labels without an extension dictionary or a Sign
		/// record are skipped. Returns an empty list when none match or on failure.
		/// </summary>
		public static List<ObjectId> GetLabels(ObjectId signId)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					List<ObjectId> res = new List<ObjectId>();
					Entity ent = (Entity)trans.GetObject(signId, OpenMode.ForRead);
					BlockTable table = (BlockTable)trans.GetObject(acApp.DocumentManager.MdiActiveDocument.Database.BlockTableId, OpenMode.ForRead);
					BlockTableRecord record = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForRead);
					Autodesk.Civil.DatabaseServices.Label lbl;

					foreach (ObjectId id in record)
					{
						// "AECC_GENERAL_NOTE_LABEL" is the DXF class name compared here. Only
						// labels of that class are examined.
						if (id.ObjectClass.DxfName != "AECC_GENERAL_NOTE_LABEL")
							continue;
						else
						{
							lbl = (Autodesk.Civil.DatabaseServices.Label)trans.GetObject(id, OpenMode.ForRead);
							ObjectId extDictId = lbl.ExtensionDictionary;

							if (extDictId.IsNull)
								continue;

							DBDictionary extDict = (DBDictionary)trans.GetObject(extDictId, OpenMode.ForRead);

							if (!extDict.Contains("Sign"))
								continue;

							Xrecord rec = (Xrecord)trans.GetObject(extDict.GetAt("Sign"), OpenMode.ForRead);
							TypedValue[] xrecValues = rec.Data.AsArray();
							Handle signHandle = new Handle(System.Convert.ToInt64(xrecValues[0].Value.ToString(), 16));

							if (ent.Handle != signHandle)
								continue;

							res.Add(lbl.Id);
						}
					}

					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetLabels: " + ex.Message);
			}

			return new List<ObjectId>();
		}

		/// <summary>
		/// Resolves the sign's alignment from its "Alignment" xrecord handle, then asks
		/// PlacementGuide for the station at the sign's centre point. The offset is computed but
		/// discarded, and any failure gives an empty string.
		/// </summary>
		internal static string GetStation(ObjectId id)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					if (!ContainsXrecord(id, "Alignment"))
						return string.Empty;

					TypedValue[] values = GetXrecordValues(id, "Alignment");
					Handle handle = new Handle(System.Convert.ToInt64(values[0].Value.ToString(), 16));
					ObjectId alignmentId = ObjectId.Null;
					acApp.DocumentManager.MdiActiveDocument.Database.TryGetObjectId(handle, out alignmentId);

					if (alignmentId.IsNull || !alignmentId.IsValid || alignmentId.IsErased || alignmentId.IsEffectivelyErased)
						return string.Empty;

					Point3d centerPoint = GetCenterPoint(id);
					string station = string.Empty;
					string offset = string.Empty;
					bool success = PlacementGuide.GetStationOffset(ref station, ref offset, alignmentId, centerPoint);

					if (!success)
						return string.Empty;

					trans.Commit();
					return station;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetStation: " + ex.Message);
			}

			return string.Empty;
		}

		/// <summary>
		/// Indexes 7, 8 and 9 of the "Panel" record hold Front, Row and Column, as
		/// CreateFromXrecord reads them. They are joined as front-row-column text.
		/// </summary>
		internal static string GetPanelPositionXrecord(ObjectId id)
		{
			try
			{
				TypedValue[] values = GetXrecordValues(id, "Panel");
				return values[7].Value.ToString() + "-" + values[8].Value.ToString() + "-" + values[9].Value.ToString();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetPanelPositionXrecord: " + ex.Message);
			}

			return string.Empty;
		}

		/// <summary>
		/// Makes db's annotation scale list contain the active drawing's current scale. Every other
		/// scale entry in db is then erased, leaving that one scale for annotative blocks inserted
		/// afterwards.
		/// </summary>
		internal static void SetScale(Database db)
		{
			try
			{
				ObjectContextManager ocm = db.ObjectContextManager;
				ObjectContextCollection occ = ocm.GetContextCollection("ACDB_ANNOTATIONSCALES");
				AnnotationScale acAnnoScale = new AnnotationScale();
				acAnnoScale.DrawingUnits = acApp.DocumentManager.MdiActiveDocument.Database.Cannoscale.DrawingUnits;
				acAnnoScale.Name = acApp.DocumentManager.MdiActiveDocument.Database.Cannoscale.Name;
				acAnnoScale.PaperUnits = acApp.DocumentManager.MdiActiveDocument.Database.Cannoscale.PaperUnits;
				// The scale is added only when db has no scale of that name yet. A fresh default
				// drawing may already hold it.
				if (!occ.HasContext(acAnnoScale.Name))
					occ.AddContext(acAnnoScale);
				List<ObjectId> ids = new List<ObjectId>();

				foreach (var v in occ)
					if (v.Name != acApp.DocumentManager.MdiActiveDocument.Database.Cannoscale.Name)
						ids.Add(new ObjectId(v.UniqueIdentifier));

				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					foreach (ObjectId id in ids)
					{
						DBObject obj = trans.GetObject(id, OpenMode.ForWrite);
						obj.Erase();
					}

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - SetScale: " + ex.Message);
			}
		}

		internal static void RotateBlocks(ObjectId blockId, Point3d centerPoint, double angle)
		{
			List<ObjectId> list = new List<ObjectId>();
			list.Add(blockId);
			RotateBlocks(list, centerPoint, angle);
		}

		/// <summary>
		/// Applies one rotation about centerPoint to all references, so they turn together as a
		/// rigid group. The angle is in radians, counter-clockwise about +Z. Any id that is not a
		/// block reference throws, and the whole batch is rolled back.
		/// </summary>
		internal static void RotateBlocks(List<ObjectId> blockIds, Point3d centerPoint, double angle)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Matrix3d rotate = Matrix3d.Rotation(angle, Vector3d.ZAxis, centerPoint);

					foreach (ObjectId id in blockIds)
					{
						BlockReference block = (BlockReference)trans.GetObject(id, OpenMode.ForWrite);
						block.TransformBy(rotate);
					}

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - RotateBlocks: " + ex.Message);
			}
		}

		public static Point3d GetCenterPoint(ObjectId id)
		{
			List<ObjectId> list = new List<ObjectId>();
			list.Add(id);
			return GetCenterPoint(list);
		}

		/// <summary>
		/// Returns the midpoint of the combined extents of all the block references, in the XY
		/// plane with Z 0. Example: references spanning X 0..4 and 6..10 give a centre X of 5. The
		/// origin comes back when nothing has extents or on failure.
		/// </summary>
		public static Point3d GetCenterPoint(List<ObjectId> ids)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Extents3d extents = new Extents3d();
					bool hasExtents = false;

					foreach (ObjectId b in ids)
					{
						BlockReference br = (BlockReference)trans.GetObject(b, OpenMode.ForRead);

						if (br.Bounds.HasValue) 
						{
							if (hasExtents)
								extents.AddExtents(br.GeometricExtents);
							else
								extents = br.GeometricExtents;
							hasExtents = true;
						}
					}

					if (extents.MaxPoint.X < extents.MinPoint.X)
						return new Point3d();

					trans.Commit();
					return new Point3d((extents.MaxPoint.X + extents.MinPoint.X) / 2, (extents.MaxPoint.Y + extents.MinPoint.Y) / 2, 0);
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetCenterPoint: " + ex.Message);
			}

			return new Point3d();
		}

		/// <summary>
		/// Finds the alignment's tangent at the station nearest centerPoint and takes the angle of
		/// a vector perpendicular to it. Posts get a quarter turn less than panels, and a positive
		/// offset adds a half turn. Example: a perpendicular at PI/2 gives a post PI/2 - PI/2 = 0,
		/// and with positive offset PI.
		/// </summary>
		public static double GetAlignAngle(ObjectId alignId, bool isPanel, Point3d centerPoint)
		{
			try
			{
				using (Transaction trans = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartOpenCloseTransaction())
				{
					Autodesk.Civil.DatabaseServices.Alignment align = (Autodesk.Civil.DatabaseServices.Alignment)trans.GetObject(alignId, OpenMode.ForRead);
					double station = 0;
					double offset = 0;

					try
					{
						// A failure to project the point is swallowed, leaving station and offset
						// at 0, so the angle is taken at distance -StartingStation.
						align.StationOffset(centerPoint.X, centerPoint.Y, ref station, ref offset);
					}
					catch { }

					// GetPointAtDist measures from the alignment start, so the starting station is
					// subtracted. Example: starting station 1000 and station 1250 give distance
					// 250.
					Point3d point = align.GetPointAtDist(station - align.StartingStation);
					Vector3d vector = align.GetFirstDerivative(point);
					Vector3d perp = vector.GetPerpendicularVector();
					double angle = Math.Atan2(perp.Y, perp.X);

					if (!isPanel)
						angle -= Math.PI / 2;

					if (offset > 0)
						angle += Math.PI;

					trans.Commit();
					return angle;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Commons - GetAlignAngle: " + ex.Message);
			}

			return 0;
		}
		#endregion


		#region DrawingImport

		/// <summary>
		/// Rebuilds Assemblies from the signs in the active drawing. It resets the current assembly
		/// and panel, imports each distinct assembly name found in model space, then sets each
		/// assembly's Structure text and sorts.
		/// </summary>
		internal static void ImportFromDrawing()
		{
			try
			{
				Assemblies.Clear();
				CurAssembly = new SignAssembly();
				CurPanel = new SignPanel();
				List<string> names = GetAssemblyNamesDrawing();

				foreach (string name in names)
					ImportAssembly(name);

				SetStructure();
				SortAssemblies();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - ImportFromDrawing: " + ex.Message);
			}
		}

		/// <summary>
		/// Reuses the assembly with this name when one exists: its panels are cleared and its post
		/// replaced, so a re-import never duplicates panels. Otherwise a new assembly is added.
		/// Each id is then folded in through UpdateAssembly.
		/// </summary>
		private static void CreateAssembly(List<ObjectId> ids, string assemblyName)
		{
			try
			{
				SignAssembly assembly;

				if (Assemblies.Any(a => a.Name == assemblyName))
				{
					assembly = Assemblies.First(a => a.Name == assemblyName);
					assembly.Panels.Clear();
					assembly.Post = new SignPost();
				}
				else
				{
					assembly = new SignAssembly();
					Assemblies.Add(assembly);
				}

				foreach (ObjectId id in ids)
					UpdateAssembly(assembly, id);

				SortAssemblies();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - CreateAssembly: " + ex.Message);
			}
		}

		/// <summary>
		/// Folds one drawing entity into the assembly. An entity with a "Panel" record adds a panel
		/// and may copy post data from its PostCombined record. Any other entity is read as a post
		/// through its "Post" record, so callers pass only ids carrying one of those records, as
		/// GetAssemblyIds does.
		/// </summary>
		internal static void UpdateAssembly(SignAssembly assembly, ObjectId id)
		{
			try
			{
				if (ContainsXrecord(id, "Panel"))
				{
					SignPanel panel = null;
					SignPost post = null;
					string alignName = string.Empty;
					string station = string.Empty;
					DateTime created = DateTime.Now;
					CreateFromXrecord(id, ref panel, ref post, ref alignName, ref station, ref created);

					if (post != null)
					{
						// The combined record's PayName is copied into the assembly post's
						// PayItem. A non-empty PayItem is what SetStructure later uses to decide
						// between post and panel-only assemblies.
						assembly.Post.PayItem = post.PayName;
						assembly.Post.AssemblyName = post.AssemblyName;
						assembly.Post.Installation = post.Installation;
						assembly.Post.Mounting = post.Mounting;
						assembly.Post.State = post.State;
						assembly.Post.SignType = post.SignType;
						assembly.Post.Option = post.Option;
						assembly.Post.BlockName = post.BlockName;
						assembly.Combined = true;

						if (!string.IsNullOrWhiteSpace(alignName))
							assembly.DisplayName = assembly.Post.AssemblyName + " (" + alignName + " : " + station + ")";
						else
							assembly.DisplayName = assembly.Post.AssemblyName;
					}

					// The block to draw is looked up from appSettings.panelDefs by application,
					// class and panel name together. When no definition matches, the block name
					// stays empty, and AddSignPanelToDatabase then inserts nothing for this panel.
					if (appSettings.panelDefs.Any(a => a.App == panel.Application && a.ClassName == panel.PanelClass && a.PanelName == panel.PanelName))
					{
						PanelDef def = appSettings.panelDefs.First(a => a.App == panel.Application && a.ClassName == panel.PanelClass && a.PanelName == panel.PanelName);
						panel.BlockName = def.PanelBlock;
						panel.BlockLibrary = def.ClassLibrary;
					}
					else
					{
						panel.BlockName = string.Empty;
						panel.BlockLibrary = string.Empty;
					}

					assembly.Panels.Add(panel);
					assembly.Name = panel.AssemblyName;
					// Each panel processed overwrites the name and creation time, so with several
					// panels the last one read wins.
					assembly.CreatedTime = created;

					if (string.IsNullOrWhiteSpace(assembly.DisplayName))
						assembly.DisplayName = assembly.Name;
				}
				else
				{
					TypedValue[] values = GetXrecordValues(id, "Post");
					assembly.Post.AssemblyName = values[0].Value.ToString();
					assembly.Post.PayItem = values[1].Value.ToString();
					assembly.Post.Installation = values[2].Value.ToString();
					assembly.Post.Mounting = values[3].Value.ToString();
					assembly.Post.State = values[4].Value.ToString();
					assembly.Post.SignType = values[5].Value.ToString();
					assembly.Post.Option = values[6].Value.ToString();
					assembly.Name = values[0].Value.ToString();
					// Index 7 holds the creation time as a tick count.
					assembly.CreatedTime = new DateTime(System.Convert.ToInt64(values[7].Value));

					try
					{
						// A Post record with only eight values throws here, and the catch leaves
						// the post without a block name.
						assembly.Post.BlockName = values[8].Value.ToString();
					}
					catch
					{
						assembly.Post.BlockName = "";
					}

					string alignmentName = GetAlignmentNameFromSign(id);

					if (!string.IsNullOrWhiteSpace(alignmentName))
						assembly.DisplayName = assembly.Name + " (" + alignmentName + " : " + GetStation(id) + ")";
					else
						assembly.DisplayName = assembly.Name;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - UpdateAssembly: " + ex.Message);
			}
		}

		/// <summary>
		/// Applies the three-way rule to every assembly. Combined wins first; otherwise an empty
		/// post PayItem means panel only, and any PayItem means panel and post.
		/// </summary>
		public static void SetStructure()
		{
			try
			{
				foreach (SignAssembly assembly in Assemblies)
				{
					if (assembly.Combined)
						assembly.Structure = "Panel and Post Combined";
					else if (string.IsNullOrWhiteSpace(assembly.Post.PayItem))
						assembly.Structure = "Panel Only";
					else
						assembly.Structure = "Panel and Post";
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - SetStructure: " + ex.Message);
			}
		}

		/// <summary>
		/// Same rule as the parameterless overload, applied only to the first assembly with this
		/// name. A name not in the collection is ignored.
		/// </summary>
		private static void SetStructure(string assemblyName)
		{
			try
			{
				if (!Assemblies.Any(a => a.Name == assemblyName))
					return;

				SignAssembly assembly = Assemblies.First(a => a.Name == assemblyName);

				if (assembly.Combined)
					assembly.Structure = "Panel and Post Combined";
				else if (string.IsNullOrWhiteSpace(assembly.Post.PayItem))
					assembly.Structure = "Panel Only";
				else
					assembly.Structure = "Panel and Post";
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - SetStructure: " + ex.Message);
			}
		}

		/// <summary>
		/// Builds a SignPanel from the fixed value order of the "Panel" xrecord. Index 0 is the
		/// assembly name, 1 application, 2 class, 3 name, 4 description, 5 size, 6 state, 7 front,
		/// 8 row, 9 column, 10 created ticks, 11 pay name and 12 pay item. A shorter record throws,
		/// leaving panel partly filled or null.
		/// </summary>
		private static void CreateFromXrecord(ObjectId id, ref SignPanel panel, ref SignPost post, ref string alignName, ref string station, ref DateTime created)
		{
			try
			{
				TypedValue[] values = GetXrecordValues(id, "Panel");
				panel = new SignPanel();
				panel.AssemblyName = values[0].Value.ToString();
				panel.Application = values[1].Value.ToString();
				panel.PanelClass = values[2].Value.ToString();
				panel.PanelName = values[3].Value.ToString();
				panel.PanelDescription = values[4].Value.ToString();
				panel.PanelSize = values[5].Value.ToString();
				panel.State = values[6].Value.ToString();
				panel.Front = System.Convert.ToBoolean(values[7].Value);
				panel.Row = System.Convert.ToInt32(values[8].Value);
				panel.Column = System.Convert.ToInt32(values[9].Value);
				created = new DateTime(System.Convert.ToInt64(values[10].Value));
				panel.PayName = values[11].Value.ToString();
				panel.PayItem = values[12].Value.ToString();
				// Combines pay name and pay item into one display value, for example "Post - 123"
				// from "Post" and "123".
				panel.PanelOnlyPayItem = panel.PayName + " - " + panel.PayItem;
				SetFields(id, ref panel);
				SetPostCombined(id, ref post, ref station);
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - CreateFromXrecord: " + ex.Message);
			}
		}

		/// <summary>
		/// Copies the text of attributes tagged FIELD1 to FIELD6 into Fields slots 0 to 5 and marks
		/// those slots used. ClearFields runs first, so slots with no matching attribute end up
		/// cleared rather than keeping old text.
		/// </summary>
		internal static void SetFields(ObjectId id, ref SignPanel panel)
		{
			try
			{
				using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
				{
					panel.ClearFields();
					BlockReference br = (BlockReference)trans.GetObject(id, OpenMode.ForRead);

					foreach (ObjectId attId in br.AttributeCollection)
					{
						if (attId.IsErased)
							continue;

						AttributeReference attribute = (AttributeReference)trans.GetObject(attId, OpenMode.ForRead);

						if (attribute == null)
							continue;

						// Tags are matched exactly and case-sensitively. Example: "FIELD3" goes to
						// slot 2, while "Field3" or "FIELD7" is ignored.
						int index = attribute.Tag switch
						{
							"FIELD1" => 0,
							"FIELD2" => 1,
							"FIELD3" => 2,
							"FIELD4" => 3,
							"FIELD5" => 4,
							"FIELD6" => 5,
							_ => -1
						};

						if (index < 0)
							continue;

						panel.Fields[index] = attribute.TextString;
						panel.FieldsUsed[index] = true;
					}

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - SetFields: " + ex.Message);
			}
		}

		/// <summary>
		/// Creates post only when the panel carries a "PostCombined" record, and fills station only
		/// when its "Alignment" handle resolves to a live object. Otherwise post stays as passed
		/// in, which UpdateAssembly takes as a panel with no combined post.
		/// </summary>
		internal static void SetPostCombined(ObjectId id, ref SignPost post, ref string station)
		{
			try
			{
				if (!ContainsXrecord(id, "PostCombined"))
					return;

				TypedValue[] values = GetXrecordValues(id, "PostCombined");
				post = new SignPost();
				post.AssemblyName = values[0].Value.ToString();
				post.PayName = values[1].Value.ToString();
				post.Installation = values[2].Value.ToString();
				post.Mounting = values[3].Value.ToString();
				post.State = values[4].Value.ToString();
				post.SignType = values[5].Value.ToString();
				post.Option = values[6].Value.ToString();

				try
				{
					// The block name is optional at index 8. Each branch also prints a message to
					// the command line reporting whether it was found.
					Active.InfoMessage("post value in post combined: " + values[8].Value.ToString());
					post.BlockName = values[8].Value.ToString();
				}
				catch
				{
					Active.InfoMessage("no post value in post combined");
					post.BlockName = "";
				}

				if (!ContainsXrecord(id, "Alignment"))
					return;

				values = GetXrecordValues(id, "Alignment");
				Handle handle = new Handle(System.Convert.ToInt64(values[0].Value.ToString(), 16));
				ObjectId alignmentId = ObjectId.Null;
				Active.Database.TryGetObjectId(handle, out alignmentId);

				if (alignmentId.IsNull || !alignmentId.IsValid || alignmentId.IsErased || alignmentId.IsEffectivelyErased)
					return;

				string offset = string.Empty;
				PlacementGuide.GetStationOffset(ref station, ref offset, alignmentId, GetCenterPoint(id));
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - SetPostCombined: " + ex.Message);
			}
		}

		/// <summary>
		/// Re-reads one assembly from the drawing. When no entity carries its name any longer, the
		/// stale entry is removed from Assemblies; otherwise it is rebuilt, classified and the
		/// collection resorted.
		/// </summary>
		internal static void ImportAssembly(string assemblyName)
		{
			try
			{
				List<ObjectId> ids = GetAssemblyIds(assemblyName, true, true);

				if (ids.Count == 0)
				{
					if (Assemblies.Any(a => a.Name == assemblyName))
						Assemblies.Remove(Assemblies.First(a => a.Name == assemblyName));

					return;
				}

				CreateAssembly(ids, assemblyName);
				SetStructure(assemblyName);
				SortAssemblies();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - ImportAssembly: " + ex.Message);
			}
		}

		/// <summary>
		/// Collects live model-space block references tied to the assembly name through their Panel
		/// or Post records, as selected by the flags. With isPanel set, an entity that has a Panel
		/// record is judged only on that record and never on a Post record it may also carry.
		/// </summary>
		internal static List<ObjectId> GetAssemblyIds(string assemblyName, bool isPanel, bool isPost)
		{
			try
			{
				using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
				{
					List<ObjectId> res = new List<ObjectId>();
					BlockTable table = (BlockTable)trans.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
					BlockTableRecord record = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForRead);

					foreach (ObjectId id in record)
					{
						if (id.IsNull || !id.IsValid || id.IsErased || id.IsEffectivelyErased)
							continue;

						if (id.ObjectClass.DxfName != "INSERT")
							continue;

						if (isPanel && ContainsXrecord(id, "Panel"))
						{
							if (assemblyName != GetPanelAssemblyNameXrecord(id))
								continue;
						}
						else if (isPost && ContainsXrecord(id, "Post"))
						{
							if (assemblyName != GetPostAssemblyNameXrecord(id))
								continue;
						}
						else
							continue;

						res.Add(id);
					}

					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - GetAssemblyIds: " + ex.Message);
			}

			return new List<ObjectId>();
		}

		/// <summary>
		/// Lists each distinct assembly name found in model space, in the order first seen. The
		/// name is taken from the Panel record when present, otherwise from the Post record. An
		/// entity whose record holds an empty name adds an empty entry.
		/// </summary>
		internal static List<string> GetAssemblyNamesDrawing()
		{
			try
			{
				using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
				{
					List<string> res = new List<string>();
					BlockTable table = (BlockTable)trans.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
					BlockTableRecord record = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForRead);

					foreach (ObjectId id in record)
					{
						if (id.IsNull || !id.IsValid || id.IsErased || id.IsEffectivelyErased)
							continue;

						if (id.ObjectClass.DxfName != "INSERT")
							continue;

						if (ContainsXrecord(id, "Panel"))
						{
							string name = GetPanelAssemblyNameXrecord(id);

							if (!res.Contains(name))
								res.Add(name);
						}
						else if (ContainsXrecord(id, "Post"))
						{
							string name = GetPostAssemblyNameXrecord(id);

							if (!res.Contains(name))
								res.Add(name);
						}
					}

					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("DrawingImport - GetAssemblyNamesDrawing: " + ex.Message);
			}

			return new List<string>();
		}
		#endregion


		#region Layout

		/// <summary>
		/// Lays out the current assembly using the shared CurAssembly.
		/// </summary>
		internal static void UpdateSignAssemblyLayout()
		{
			UpdateSignAssemblyLayout(CurAssembly);
		}

		/// <summary>
		/// Measures each panel's block in its own throwaway drawing, then assigns
		/// BlockPlacementPoint for rows 0 to 4. Back rows are stacked downward from y = 0 in order
		/// 4 to 0, followed by GapFrontBack and the front rows 0 to 4. Panels outside rows 0 to 4
		/// are measured but never placed.
		/// </summary>
		internal static void UpdateSignAssemblyLayout(SignAssembly assembly)
		{
			try
			{
				if (assembly == null || assembly.Panels.Count == 0)
					return;

				double y = 0;

				foreach (SignPanel panel in assembly.Panels)
				{
					using (Database db = new Database(true, false))
					{
						SetScale(db);
						ObjectId id = AddSignPanelToDatabase(panel, false, db);
						// Only width and height of these extents are used later, so the position
						// the block was measured at does not matter.
						SetPanelExtents(panel, id, db);
					}
				}

				// "Center" centres each row on the widest row and "Left" runs left to right from x
				// = 0. Any other value runs right to left from x = 0, with the highest column
				// placed first.
				string justification = Settings.Default.userJustification;
				bool center = justification == "Center";
				bool rightToLeft = justification != "Left" && !center;
				double maxWidth = 0;

				IEnumerable<SignPanel> RowPanels(int row, bool front)
				{
					return assembly.Panels.Where(a => a.Row == row && a.Front == front).OrderBy(a => a.Column);
				}

				void LayoutRow(int row, bool front)
				{
					List<SignPanel> panels = RowPanels(row, front).ToList();

					if (panels.Count == 0)
						return;

					double rowHeight = 0;
					double rowWidth = 0;

					foreach (SignPanel panel in panels)
					{
						double height = panel.BlockExtents.MaxPoint.Y - panel.BlockExtents.MinPoint.Y;

						if (rowHeight < height)
							rowHeight = height;

						rowWidth += panel.BlockExtents.MaxPoint.X - panel.BlockExtents.MinPoint.X;
					}

					// Half the tallest panel plus GapHeight moves y down to the row's centre line.
					// The same step after the row leaves y at its bottom edge plus the gap.
					y -= rowHeight / 2 + GapHeight;

					// Centring uses panel widths without the gaps. Example: maxWidth 20 and a
					// 16-wide row start at x = 2.
					double x = center ? (maxWidth - rowWidth) / 2 : 0;
					double direction = rightToLeft ? -1 : 1;
					IEnumerable<SignPanel> ordered = rightToLeft ? panels.OrderByDescending(a => a.Column) : panels;

					foreach (SignPanel panel in ordered)
					{
						double halfWidth = (panel.BlockExtents.MaxPoint.X - panel.BlockExtents.MinPoint.X) / 2;
						// Each panel is centred half its width beyond the running x, then x skips
						// the other half plus GapWidth. Example: left layout, widths 10 and 6,
						// GapWidth 2: centres at 5 and 15, with x ending at 20.
						x += direction * halfWidth;
						panel.BlockPlacementPoint = new Point3d(x, y, 0);
						x += direction * (halfWidth + GapWidth);
					}

					y -= rowHeight / 2 + GapHeight;
				}

				// The widest row, front or back, sets maxWidth. It must be known before any row is
				// laid out, because centring depends on it.
				if (center)
				{
					for (int row = 0; row < 5; row++)
					{
						double width = 0;

						foreach (SignPanel panel in RowPanels(row, false))
							width += panel.BlockExtents.MaxPoint.X - panel.BlockExtents.MinPoint.X;

						if (maxWidth < width)
							maxWidth = width;

						width = 0;

						foreach (SignPanel panel in RowPanels(row, true))
							width += panel.BlockExtents.MaxPoint.X - panel.BlockExtents.MinPoint.X;

						if (maxWidth < width)
							maxWidth = width;
					}
				}

				for (int row = 4; row >= 0; row--)
					LayoutRow(row, false);

				y -= GapFrontBack;

				for (int row = 0; row < 5; row++)
					LayoutRow(row, true);
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("UpdateSignAssemblyLayout - UpdateSignAssemblyLayout: " + ex.Message);
			}
		}

		/// <summary>
		/// Copies the reference's geometric extents into the panel when it has bounds. Without
		/// bounds, BlockExtents keeps its previous value, which the layout then uses.
		/// </summary>
		private static void SetPanelExtents(SignPanel panel, ObjectId id, Database db)
		{
			try
			{
				using (Transaction trans = db.TransactionManager.StartOpenCloseTransaction())
				{
					Document doc = Application.DocumentManager.GetDocument(db);

					using (doc?.LockDocument())
					{
						BlockReference br = (BlockReference)trans.GetObject(id, OpenMode.ForRead);

						if (br.Bounds.HasValue)
							panel.BlockExtents = br.GeometricExtents;

						trans.Commit();
					}
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("UpdateSignAssemblyLayout - SetPanelExtents: " + ex.Message);
			}
		}
		#endregion


		#region Methods
		/// <summary>
		/// Names come from the in-memory Assemblies collection, not from the drawing, so they can
		/// lag behind the drawing until ImportFromDrawing runs again.
		/// </summary>
		internal static List<string> GetAssemblyNames()
		{
			try
			{
				List<string> res = new List<string>();

				foreach (SignAssembly assembly in Assemblies)
					res.Add(assembly.Name);

				return res;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - GetAssemblyNames: " + ex.Message);
			}

			return null;
		}

		/// <summary>
		/// Produces the first free name built from the configured prefix, following
		/// GetNextAssemblyName's rules.
		/// </summary>
		public static string GetAssemblyNameAuto()
		{
			return GetNextAssemblyName(Settings.Default.userAssemblyNamePrefix);
		}

		public static List<string> LayersToList()
		{
			try
			{
				List<string> res = new List<string>();
				// Starts the list with an empty entry, then adds every layer name, sorted with
				// natural ordering.
				res.Add(string.Empty);
				LayerTableRecord acLyrTblRec;

				using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
				{
					LayerTable acLyrTbl = acTrans.GetObject(Active.Database.LayerTableId, OpenMode.ForRead) as LayerTable;

					foreach (ObjectId acObjId in acLyrTbl)
					{
						acLyrTblRec = acTrans.GetObject(acObjId, OpenMode.ForRead) as LayerTableRecord;
						res.Add(acLyrTblRec.Name);
					}

					acTrans.Commit();
				}

				return res.OrderBy(x => x, new NaturalStringComparer()).ToList();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - LayersToList: " + ex.Message);
				return null;
			}
		}

		/// <summary>
		/// Reads the guide-sign library drawing into a side database and lists the trimmed names of
		/// its block table records, skipping blank ones. A missing file or any failure gives an
		/// empty list.
		/// </summary>
		public static List<string> GetGuideSignLibBlockNames()
		{
			Database db = null;

			try
			{
				List<string> res = new List<string>();
				string path = Settings.Default.userCustomGuide;

				if (!System.IO.File.Exists(path))
					return new List<string>();

				using (db = new Database(false, true))
				{
					db.ReadDwgFile(path, FileShare.Read, true, string.Empty);

					using (Transaction trans = db.TransactionManager.StartOpenCloseTransaction())
					{
						BlockTable table = (BlockTable)trans.GetObject(db.BlockTableId, OpenMode.ForRead);

						foreach (ObjectId id in table)
						{
							BlockTableRecord record = (BlockTableRecord)trans.GetObject(id, OpenMode.ForRead);

							if (record.Name.ToString().Trim().Length > 0)
								res.Add(record.Name.ToString().Trim());
						}

						trans.Commit();
					}
				}

				return res;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - GetGuideSignLibBlockNames: " + ex.Message);
			}

			return new List<string>();
		}

		/// <summary>
		/// Replaces the collection with a sorted copy instead of sorting in place, so the
		/// Assemblies setter notifies bindings. The "Name" setting sorts by display name; any other
		/// value sorts by creation time.
		/// </summary>
		public static void SortAssemblies()
		{
			try
			{
				if (Settings.Default.userSorting == "Name")
					Assemblies = new ObservableCollection<SignAssembly>(Assemblies.OrderBy(a => a.DisplayName));
				else
					Assemblies = new ObservableCollection<SignAssembly>(Assemblies.OrderBy(a => a.CreatedTime));
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - SortAssemblies: " + ex.Message);
			}
		}

		/// <summary>
		/// Returns the dash and zero padding that brings a number up to three digits. Example:
		/// length 1 gives "-00", so "7" becomes "-007"; length 3 or more gives a bare "-".
		/// </summary>
		public static string SetLeader(int length)
		{
			switch (length)
			{
				case 1: return "-00";
				case 2: return "-0";
				default: return "-";
			}
		}

		/// <summary>
		/// Finds the first unused name of the form prefix-NNN, counting from 001 and checking both
		/// sign assembly names and group names in the active drawing. Example: "SGN-004" yields
		/// prefix "SGN", and if SGN-001 is taken but SGN-002 is not, the result is "SGN-002".
		/// </summary>
		internal static string GetNextAssemblyName(string oldName)
		{
			try
			{
				int number = 1;
				string prefix = string.Empty;
				List<string> groups = GetGroups();
				List<string> signs = GetAssemblyNamesDrawing();
				int index = oldName.LastIndexOf("-");

				// A dash followed by exactly three characters that parse as a number is treated as
				// a suffix and stripped. Example: "A-12X" keeps "A-12X" as its prefix because
				// "12X" does not parse.
				if (index > 0 && index == oldName.Length - 4)
				{
					int n = 0;

					if (int.TryParse(oldName.Substring(index + 1), out n))
						prefix = oldName.Substring(0, index);
					else
						prefix = oldName;
				}
				else
					if (index == 0)
					prefix = Settings.Default.userAssemblyNamePrefix;
				else
					prefix = oldName;

				// A single trailing dash is dropped, so "SGN-" produces names such as "SGN-001"
				// rather than "SGN--001".
				if (prefix.Length > 0 && prefix[prefix.Length - 1] == '-')
					prefix = prefix.Substring(0, prefix.Length - 1);

				while (signs.Contains(prefix + "-" + number.ToString().PadLeft(3, '0')) || groups.Contains(prefix + "-" + number.ToString().PadLeft(3, '0')))
					number++;

				prefix = prefix + "-" + number.ToString().PadLeft(3, '0');

				return prefix;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - GetNextAssemblyName: " + ex.Message);
			}

			return null;
		}

		/// <summary>
		/// Lists the names of all groups in the active drawing. Returns null on failure, which
		/// makes GetNextAssemblyName fail and also return null.
		/// </summary>
		internal static List<string> GetGroups()
		{
			try
			{
				using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
				{
					List<string> res = new List<string>();
					DBDictionary group = (DBDictionary)trans.GetObject(Active.Database.GroupDictionaryId, OpenMode.ForRead);

					foreach (DBDictionaryEntry e in group)
					{
						Autodesk.AutoCAD.DatabaseServices.Group grp = (Autodesk.AutoCAD.DatabaseServices.Group)trans.GetObject(group.GetAt(e.Key.ToString()), OpenMode.ForRead);
						res.Add(grp.Name);
					}

					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - GetGroups: " + ex.Message);
			}

			return null;
		}

		/// <summary>
		/// Returns the block name of the first model-space post whose Post record names this
		/// assembly. The comparison trims both names but is case-sensitive. Returns an empty string
		/// when no post matches.
		/// </summary>
		public static string GetPostBlockNameFromAssembly(string assemblyname)
		{
			string blockname = String.Empty;
			try
			{
				using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
				{
					BlockTable table = (BlockTable)trans.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
					BlockTableRecord record = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForRead);

					foreach (ObjectId id in record)
					{
						if (id.ObjectClass.DxfName != "INSERT")
							continue;
						else
						{
							string oldName = "";

							if (ContainsXrecord(id, "Post"))
								oldName = GetPostAssemblyNameXrecord(id);
							else
								continue;

							if (oldName.Trim().Equals(assemblyname.Trim()))
							{
								BlockReference br = (BlockReference)trans.GetObject(id, OpenMode.ForRead);
								return br.Name;
							}
						}
					}

					trans.Commit();
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - GetPostBlockNameFromAssembly: " + ex.Message);
			}

			return blockname;
		}

		/// <summary>
		/// Same scan as the parameterless overload but over the given database's model space. This
		/// overload returns null on failure instead of an empty list.
		/// </summary>
		internal static List<string> GetAssemblyNamesDrawing(Database db)
		{
			try
			{
				using (Transaction trans = db.TransactionManager.StartOpenCloseTransaction())
				{
					List<string> res = new List<string>();
					BlockTable table = (BlockTable)trans.GetObject(db.BlockTableId, OpenMode.ForRead);
					BlockTableRecord record = (BlockTableRecord)trans.GetObject(table[BlockTableRecord.ModelSpace], OpenMode.ForRead);

					foreach (ObjectId id in record)
					{
						if (id.ObjectClass.DxfName != "INSERT")
							continue;
						else
						{
							string temp = "";

							if (ContainsXrecord(id, "Panel"))
								temp = GetPanelAssemblyNameXrecord(id);
							else
								if (ContainsXrecord(id, "Post"))
								temp = GetPostAssemblyNameXrecord(id);
							else
								continue;

							if (!res.Contains(temp))
								res.Add(temp);
						}
					}

					trans.Commit();
					return res;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - GetAssemblyNamesDrawing: " + ex.Message);
			}

			return null;
		}

		/// <summary>
		/// Enables or disables the Labels, Tools and Settings tabs together; the Assembly tab is
		/// left alone. Each property is written only when it differs from the requested state.
		/// </summary>
		internal static void SetTabView(bool enabled)
		{
			try
			{
				if (toolboxLabel.IsEnabled != enabled)
					toolboxLabel.IsEnabled = enabled;

				if (toolboxOther.IsEnabled != enabled)
					toolboxOther.IsEnabled = enabled;

				if (toolboxSettings.IsEnabled != enabled)
					toolboxSettings.IsEnabled = enabled;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - SetTabView: " + ex.Message);
			}
		}

		/// <summary>
		/// COLORTHEME 0 selects the dark dictionary and any other value the light one. Every tool
		/// window that exists gets its merged dictionaries replaced, and windows that are still
		/// null are skipped.
		/// </summary>
		internal static void SetTheme()
		{
			try
			{
				string res = string.Empty;

				if (int.Parse(acApp.GetSystemVariable("COLORTHEME").ToString()) == 0)
					res = "ThemeDark.xaml";
				else
					res = "ThemeLight.xaml";

				if (toolboxAssembly != null)
				{
					toolboxAssembly.Resources.MergedDictionaries.Clear();
					toolboxAssembly.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("pack://application:,,,/BelneVel;component/Forms/" + res, UriKind.Absolute) });
				}

				if (toolboxLabel != null)
				{
					toolboxLabel.Resources.MergedDictionaries.Clear();
					toolboxLabel.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("pack://application:,,,/BelneVel;component/Forms/" + res, UriKind.Absolute) });
				}

				if (toolboxOther != null)
				{
					toolboxOther.Resources.MergedDictionaries.Clear();
					toolboxOther.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("pack://application:,,,/BelneVel;component/Forms/" + res, UriKind.Absolute) });
				}

				if (toolboxSettings != null)
				{
					toolboxSettings.Resources.MergedDictionaries.Clear();
					toolboxSettings.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("pack://application:,,,/BelneVel;component/Forms/" + res, UriKind.Absolute) });
				}

				if (windowCleanup != null)
				{
					windowCleanup.Resources.MergedDictionaries.Clear();
					windowCleanup.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("pack://application:,,,/BelneVel;component/Forms/" + res, UriKind.Absolute) });
				}

				if (windowQuick != null)
				{
					windowQuick.Resources.MergedDictionaries.Clear();
					windowQuick.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("pack://application:,,,/BelneVel;component/Forms/" + res, UriKind.Absolute) });
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSigns - SetTheme: " + ex.Message);
			}
		}

		internal static void ShowCleanUp()
		{
			Application.ShowModelessWindow(windowCleanup);
		}

		/// <summary>
		/// Shows the open-assembly dialog modally with the current theme, then hands back the
		/// chosen path and the state of the settings checkbox through the ref parameters.
		/// </summary>
		internal static void ShowOpenAssembly(ref string path, ref bool loadSettings)
		{
			OpenAssembly oa = new OpenAssembly();
			string resourceName = string.Empty;

			if (int.Parse(acApp.GetSystemVariable("COLORTHEME").ToString()) == 0)
				resourceName = "ThemeDark.xaml";
			else
				resourceName = "ThemeLight.xaml";
			oa.Resources.MergedDictionaries.Clear();
			oa.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("pack://application:,,,/BelneVel;component/Forms/" + resourceName, UriKind.Absolute) });
			Application.ShowModalWindow(oa);
			path = oa.path;
			loadSettings = oa.chkSettings.IsChecked.Value;
		}

		/// <summary>
		/// Placeholder handler attached around the add-and-remove sequences that keep other
		/// handlers from being attached twice.
		/// </summary>
		public static void DoNothing(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Derives a GUID from a hash of the namespace (32 hex digits, no hyphens), a colon and the
		/// value, so the same palette name always gives the same id. A null value hashes like an
		/// empty string.
		/// </summary>
		private static Guid CreateDeterministicGuid(Guid namespaceId, string value)
		{
			string text = $"{namespaceId:N}:{value ?? string.Empty}";
			byte[] hash = SHA256.HashData(Encoding.UTF8.GetBytes(text));
			Span<byte> bytes = stackalloc byte[16];
			hash.AsSpan(0, 16).CopyTo(bytes);
			// Sets the version nibble to 5 and the variant bits to binary 10, so the hashed bytes
			// read as a name-based, RFC-variant GUID.
			bytes[7] = (byte)((bytes[7] & 0x0F) | 0x50);
			bytes[8] = (byte)((bytes[8] & 0x3F) | 0x80);
			return new Guid(bytes.ToArray());
		}

		#region CallBacks
		/// <summary>
		/// Saves all settings on every property change, and re-sorts assemblies when the sorting
		/// choice changes.
		/// </summary>
		private static void SaveSettings(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			Settings.Default.Save();

			if (e.PropertyName == "userSorting")
			{
				SortAssemblies();
			}
		}

		/// <summary>
		/// Reapplies the theme only when COLORTHEME itself changed value.
		/// </summary>
		private static void SysVarChanged(object sender, SystemVariableChangedEventArgs e)
		{
			try
			{
				if (e.Name == "COLORTHEME" && e.Changed)
					SetTheme();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSignsInitialize - SysVarChanged: " + ex.Message);
			}

		}
		#endregion

		#region Init
		/// <summary>
		/// One-time setup, safe to call again: it returns true at once when the palette set already
		/// exists. It loads settings, attaches handlers, builds the tool windows and context menu,
		/// runs the upgrade step, imports the drawing's signs and then builds the palette. Failure
		/// to load settings shows an error box and returns false.
		/// </summary>
		internal static bool Initialize()
		{
			TextBoxSelectionBehavior.Register();

			try
			{
				if (toolboxPS != null)
					return true;

				appSettings = new ApplicationSettings();

				if (appSettings == null)
				{
					MessageBox.Show("Failed to initialize " + Program.PeltelinSignsXmlName + ".", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
					return false;
				}

				if (appSettings.Doc == null)
				{
					MessageBox.Show("Failed to load " + Program.PeltelinSignsXmlName + " file.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
					return false;
				}

				documentEvents = new DocumentEvents();
				// The remove-then-add pattern keeps SysVarChanged from being attached twice if
				// this code runs more than once.
				acApp.SystemVariableChanged += DoNothing;
				acApp.SystemVariableChanged -= SysVarChanged;
				acApp.SystemVariableChanged += new Autodesk.AutoCAD.ApplicationServices.SystemVariableChangedEventHandler(SysVarChanged);
				acApp.SystemVariableChanged -= DoNothing;
				labelSettings = new LabelSettings();
				toolboxAssembly = new ToolboxAssembly();
				toolboxLabel = new ToolboxLabel();
				toolboxOther = new ToolboxOther();
				toolboxSettings = new ToolboxSettings();
				windowCleanup = new WindowCleanUp();
				windowQuick = new WindowQuick();
				PeltelinSignsContextMenu.AddContextMenu();
				Settings.Default.PropertyChanged += DoNothing;
				Settings.Default.PropertyChanged -= SaveSettings;
				Settings.Default.PropertyChanged += SaveSettings;
				Settings.Default.PropertyChanged -= DoNothing;
				// The upgrade step runs before the import, so the import reads the records as the
				// upgrade leaves them.
				Upgrade.Upgrade2016();
				ImportFromDrawing();
				InitializeDoc();

				string paletteName = "PELTELIN Signs - " + appSettings.VersionName;
				// A name-derived id keeps the palette set identified the same way across sessions
				// for as long as its name is unchanged.
				Guid paletteId = CreateDeterministicGuid(PaletteGuidNamespace, paletteName);

				toolboxPS = new PaletteSet(paletteName, paletteId)
				{
					MinimumSize = new System.Drawing.Size(450, 800),
					Size = new System.Drawing.Size(450, 800),
					Style = PaletteSetStyles.ShowPropertiesMenu | PaletteSetStyles.ShowAutoHideButton | PaletteSetStyles.ShowCloseButton | PaletteSetStyles.NameEditable
				};

				toolboxPS.AddVisual("Assembly Creation", toolboxAssembly);
				toolboxPS.AddVisual("Labels", toolboxLabel);
				toolboxPS.AddVisual("Tools and Settings", toolboxOther);
				toolboxPS.AddVisual("User Settings", toolboxSettings);
				toolboxPS.DockEnabled = DockSides.Left | DockSides.Right;
				// Force is false here, so bounds are reset only when the palette comes up 250 or
				// smaller in either dimension.
				ApplyInitialPaletteBoundsIfNeeded(toolboxPS, false);
				SetTheme();
				SetTabView(true);
				return true;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSignsInitialize - Initialize: " + ex.Message);
			}

			return false;
		}

		/// <summary>
		/// Creates fresh copy, refresh and tooltip helpers, then clears out stray labels and
		/// connectors and refreshes the connectors that remain.
		/// </summary>
		public static void InitializeDoc()
		{
			try
			{
				copyEvent = new CopyEvent();
				refreshEvent = new RefreshEvent();
				toolTipExtra = new ToolTipExtra();
				RefreshEvent.CleanLabels();
				RefreshEvent.CleanConnectors();
				Connector.UpdateConnectors();
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("PeltelinSignsInitialize - InitializeDoc: " + ex.Message);
			}
		}

		/// <summary>
		/// Applies the default bounds at once, again at application idle, and then on up to four
		/// timer ticks 500 ms apart. The timer stops early once both sides exceed 250. Example: a
		/// palette restored at 200 by 800 is reset to 450 by 800 at screen position 200,200.
		/// </summary>
		private static void ApplyInitialPaletteBoundsIfNeeded(PaletteSet paletteSet, bool force = false)
		{
			if (paletteSet == null)
				return;

			int attempts = 0;
			System.Windows.Forms.Timer timer = null;

			Action applyBounds = () =>
			{
				if (paletteSet == null)
					return;

				if (force || paletteSet.Size.Width <= 250 || paletteSet.Size.Height <= 250)
				{
					paletteSet.MinimumSize = new System.Drawing.Size(450, 800);
					paletteSet.Size = new System.Drawing.Size(450, 800);
					paletteSet.Location = new System.Drawing.Point(200, 200);
				}
			};

			applyBounds();
			Dispatcher.CurrentDispatcher.BeginInvoke(applyBounds, DispatcherPriority.ApplicationIdle);

			timer = new System.Windows.Forms.Timer() { Interval = 500 };
			attempts = 0;
			timer.Tick += (sender, e) =>
			{
				attempts++;
				applyBounds();

				// The timer is stopped and disposed after four ticks or as soon as both dimensions
				// exceed 250, whichever comes first.
				if (attempts >= 4 || (paletteSet.Size.Width > 250 && paletteSet.Size.Height > 250))
				{
					timer.Stop();
					timer.Dispose();
				}
			};
			timer.Start();
		}
		#endregion
		#endregion
	}
}
