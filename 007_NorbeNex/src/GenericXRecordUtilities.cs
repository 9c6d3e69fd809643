/*
 * Reads and writes string data kept in Xrecords inside nested dictionaries under the working
 * database's named objects dictionary, addressed by slash-separated key paths. Each public entry
 * point splits or takes a path, resolves it through GetXRecordParentCollection to a dictionary
 * ObjectId, and then opens that dictionary in its own transaction to read, replace or remove
 * entries. Path segments written in parentheses are placeholders that a lookup delegate turns into
 * real dictionary names; a null delegate is replaced by the default lookup everywhere. Write-mode
 * resolution creates any missing dictionaries along the path, while read mode returns
 * ObjectId.Null at the first missing level.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using BelviRen;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace NorbeNex
{
	public static class GenericXRecordUtilities
	{
		/// <summary>
		/// Maps one raw path segment, together with the caller's station value, to the dictionary
		/// name actually used; every public method accepts one of these.
		/// </summary>
		public delegate string LookupCollectionNameDelegate (string rawName, double station);


		/// <summary>
		/// Compares the upper-cased reference against three fixed placeholders and returns the
		/// matching fixed dictionary name; any other text is returned unchanged, so the caller's
		/// original casing is kept.
		/// </summary>
		private static string ResolveCollectionNameReference (string nameRef, double station)
		{
			string collectionName = string.Empty;

			switch (nameRef.ToUpper())
			{
			case "(SAS_APP_COLLECTION)":
				collectionName = "sybetraSaStudioAppDictionary";
				break;

			case "(SYBETRA_COMPANY_COLLECTION)":
				collectionName = "sybetraCompanyDictionary";
				break;

			case "(SAS_IASSY_COLLECTION)":
				collectionName = "sybetraSaStudioIAssyAppDictionary";
				break;

			default:
				collectionName = nameRef;
				break;
			}

			return collectionName;
		}

		/// <summary>
		/// Only a segment that both starts with "(" and ends with ")" goes to
		/// ResolveCollectionNameReference; a plain name such as "sec" comes back as it is.
		/// </summary>
		private static string LookupCollectionNameDefaultMethod (string rawName, double station)
		{
			string collectionName = rawName;

			if (rawName.StartsWith ("(") && rawName.EndsWith (")"))
			{
				collectionName = ResolveCollectionNameReference (collectionName, station);
			}

			return collectionName;
		}

		public static LookupCollectionNameDelegate GetDefaultLookupCollectionNameMethod()
		{
			return new LookupCollectionNameDelegate (LookupCollectionNameDefaultMethod);
		}

		/// <summary>
		/// Lets every public method treat a null delegate as a request for the default lookup, so
		/// callers never have to supply one.
		/// </summary>
		private static LookupCollectionNameDelegate ValidateLookupCollectionNameMethod (LookupCollectionNameDelegate LookupCollectionNameMethod)
		{
			return LookupCollectionNameMethod == null
				? new LookupCollectionNameDelegate (LookupCollectionNameDefaultMethod)
				: LookupCollectionNameMethod;
		}

		
		/// <summary>
		/// Returns the Xrecord's typed values, or name/value pairs for every entry when the key
		/// names a dictionary; it returns null when the key is not found, the object is neither
		/// type, or an exception is swallowed.
		/// </summary>
		public static IEnumerable<Object> GetXRecordData(string key, LookupCollectionNameDelegate LookupCollectionNameMethod, double station)
		{
			IEnumerable<Object> data = null;

			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod (LookupCollectionNameMethod);

			// Write is false here, so a missing path level gives a null id rather than creating
			// dictionaries.
			ObjectId oId = GenericXRecordUtilities.FindRecordId (key, LookupCollectionNameMethod, false, station);

			if (!oId.IsNull)
			{
				TransactionManager trMgr = HostApplicationServices.WorkingDatabase.TransactionManager;

				using (Transaction trns = trMgr.StartTransaction())
				{
					DBObject oX = null;
					Xrecord oXr = null;
					try
					{
						oX = trns.GetObject (oId, OpenMode.ForRead);

						if (oX != null)
						{
							oXr = oX as Xrecord;

							if (oXr != null)
							{
								// Projects each TypedValue to its Value and drops the type codes.
								data = oXr.Data.Cast<TypedValue>().Select (tv => tv.Value);
							}
							else if (oX as DBDictionary != null)
							{
								// Each entry name is paired with what the dictionary's indexer
								// returns for that name; an empty dictionary yields an empty
								// sequence rather than null.
								DBDictionary dbDict = oX as DBDictionary;

								List<NameValuePair> nameValuePairs = new List<NameValuePair>();

								if (dbDict.Count > 0)
								{
									foreach (string key1 in ((IDictionary)dbDict).Keys)
									{
										nameValuePairs.Add (new NameValuePair (key1, dbDict[key1]));
									}
								}

								data = nameValuePairs.Cast <Object>();
							}
						}
					}
					catch (System.Exception)
					{
					}
					finally
					{
						// Commits in finally, so the transaction is committed even after a
						// swallowed exception.
						trns.Commit();

						oXr = null;
						if (oX != null)
						{
							oX.Dispose();
							oX = null;
						}

					}
				}
			}

			return data;
		}

		/// <summary>
		/// Splits Key into a parent path and a last segment, resolves the path to its dictionary
		/// (creating missing levels only when Write is true), and then looks up the last segment in
		/// it; any missing level gives ObjectId.Null.
		/// </summary>
		public static ObjectId FindRecordId(string Key, LookupCollectionNameDelegate LookupCollectionNameMethod, bool Write, double station)
		{
			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod (LookupCollectionNameMethod);

			// After this call Key holds only the last segment, which is the entry name searched
			// for below.
			string keyPath = GetKeyPathFromKey (ref Key, LookupCollectionNameMethod, station);

			ObjectId colOid = GetXRecordParentCollection(keyPath, ObjectId.Null, LookupCollectionNameMethod, Write, station);

			ObjectId recId = ((colOid.IsNull) ? ObjectId.Null : GetRecordId (colOid, Key));

			return recId;
		}

		/// <summary>
		/// Returns the id stored under key in the given dictionary, or ObjectId.Null for an empty
		/// key, a null parent, a missing entry or a swallowed exception.
		/// </summary>
		private static ObjectId GetRecordId(ObjectId ParentDictionaryOid, string key)
		{
			ObjectId objId = ObjectId.Null;

			if (key != string.Empty && !ParentDictionaryOid.IsNull)
			{
				TransactionManager trMgr = HostApplicationServices.WorkingDatabase.TransactionManager;
				Transaction trns = trMgr.StartTransaction();

				using (trns)
				{
					DBDictionary dict = null;
					try
					{
						dict = null;

						if (!ParentDictionaryOid.IsNull)
						{
							dict = (DBDictionary) trns.GetObject(ParentDictionaryOid, OpenMode.ForRead);
						}

						if (dict != null)
						{
							using (dict)
							{
								if (dict.Contains(key))
								{
									objId = dict.GetAt(key);
								}

								// The commit happens only after the dictionary was opened;
								// otherwise the read-only transaction is disposed without one.
								trns.Commit();
							}
							
							dict = null;
						}
					}
					catch (System.Exception)
					{
					}
				}
			}
			return objId;
		}

		public static bool KeyPathElementIsPlaceholder(string KeyPathElement)
		{
			return KeyPathElement.StartsWith("(") && KeyPathElement.EndsWith(")");
		}

		/// <summary>
		/// Splits on the last "/". For "(SYBETRA_COMPANY_COLLECTION)/app/sec/k" it returns
		/// "(SYBETRA_COMPANY_COLLECTION)/app/sec/" and leaves key as "k". A key without "/"
		/// returns an empty path and keeps the key as it is.
		/// </summary>
		public static string GetKeyPathFromKey(ref string key, LookupCollectionNameDelegate LookupCollectionNameMethod, double station)
		{
			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod (LookupCollectionNameMethod);

			string KeyPath = string.Empty;

			if (key.Contains("/"))
			{
				string[] keyParts = key.Split("/".ToCharArray());

				KeyPath = key.Substring(0, key.Length - keyParts.Last().Length);
				key = keyParts.Last();

				// Only a parenthesized last segment goes through the lookup here; ordinary names
				// stay as typed.
				if (GenericXRecordUtilities.KeyPathElementIsPlaceholder(keyParts.Last()))
				{
					key = LookupCollectionNameMethod (key, station);
				}
			}
			return KeyPath;
		}

		/// <summary>
		/// Stores SerializedData as a single text value in a new Xrecord, replacing any existing
		/// entry of the same name; a key without "/" gives an empty path and nothing is written.
		/// </summary>
		public static void SetXRecordData(string key, string SerializedData, LookupCollectionNameDelegate LookupCollectionNameMethod, double station)
		{
			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod(LookupCollectionNameMethod);

			string keyPath = GenericXRecordUtilities.GetKeyPathFromKey(ref key, LookupCollectionNameMethod, station);

			// Runs the last segment through the lookup again, so the stored entry name is the
			// resolved one.
			key = LookupCollectionNameMethod(key, station);

			if (keyPath != string.Empty)
			{
				// Write is true, so every missing dictionary along the path is created before the
				// record is added.
				ObjectId objectId = GenericXRecordUtilities.GetXRecordParentCollection(keyPath, ObjectId.Null, LookupCollectionNameMethod, true, station);

				TransactionManager trMgr = HostApplicationServices.WorkingDatabase.TransactionManager;
				using (Transaction trns = trMgr.StartTransaction())
				{
					DBDictionary dbDict = null;
					Xrecord xRec = null;
					try
					{
						if (!objectId.IsNull)
						{
							dbDict = (DBDictionary)trns.GetObject(objectId, OpenMode.ForWrite);
						}

						if (dbDict != null)
						{
							// remove old if there
							if (dbDict.Contains(key))
							{
								// The old entry is removed first so that SetAt below always stores
								// the new Xrecord under a free name.
								dbDict.Remove(key);
							}

							TypedValue tv = new TypedValue((int)DxfCode.Text, SerializedData);

							xRec = new Xrecord();
							xRec.Data = new ResultBuffer(tv);
							dbDict.SetAt(key, xRec);

							// Only an object not yet in the database is registered with the
							// transaction.
							if (xRec.IsNewObject)
							{
								trns.AddNewlyCreatedDBObject(xRec, true);
							}
						}
					}
					catch (System.Exception)
					{
					}
					finally
					{
						// Commits even after a swallowed exception, so any change made before the
						// failure is kept.
						trns.Commit();

						if (dbDict != null)
						{
							dbDict.Dispose();
							dbDict = null;
						}
						if (xRec != null)
						{
							xRec.Dispose();
							xRec = null;
						}

					}
				}
			}
		}

		/// <summary>
		/// Resolves a path one level per call and returns the deepest dictionary's id. With a null
		/// parent, the first segments select the company and app dictionaries; with a non-null
		/// parent, one segment is opened or created inside that parent and the call recurses on the
		/// rest. Example "comp/app/sec/": the trailing "/" is stripped, "comp" and "app" become the
		/// company and app names, the remainder "sec" goes to the recursive call, and that call's
		/// remainder is empty, so the "sec" dictionary's id is returned.
		/// </summary>
		public static ObjectId GetXRecordParentCollection(string pcKeyPath, ObjectId CurrentParentDictionaryOid, LookupCollectionNameDelegate LookupCollectionNameMethod, bool Write, double station)
		{
			ObjectId objId = CurrentParentDictionaryOid;
			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod (LookupCollectionNameMethod);

			if (pcKeyPath != null && pcKeyPath.Trim() != string.Empty)
			{
				try
				{
					// A single trailing "/" is dropped so that splitting does not yield an empty
					// last segment.
					if (pcKeyPath.EndsWith("/"))
					{
						pcKeyPath = pcKeyPath.Substring(0, pcKeyPath.Length - 1);
					}
					// Checked after the trailing slash is removed, so "./" reaches this point as
					// "." and both select the default company and app dictionaries.
					if (pcKeyPath == "." || pcKeyPath == "./")
						pcKeyPath = string.Empty;

					if (CurrentParentDictionaryOid.IsNull)
					{
						string CompanyDictionaryName = "sybetraCompanyDictionary";
						string AppDictionaryName = "sybetraSaStudioAppDictionary";

						//  handle ".." == use sybetraSaStudioAppDictionary in sybetraCompanyDictionary
						if (!pcKeyPath.StartsWith(".."))
						{
							// handle "." == use current.app Dictionary in sybetraCompanyDictionary

							if (pcKeyPath.StartsWith("."))
							{
								// Example "./myapp/sec": both leading characters are removed,
								// "myapp" replaces the default app name, the company name keeps
								// its default, and "sec" is left for the next level.
								pcKeyPath = pcKeyPath.Substring(1);

								if (pcKeyPath.StartsWith("/"))
								{
									pcKeyPath = pcKeyPath.Substring(1);
								}

								string[] keyParts1 = pcKeyPath.Split("/".ToCharArray());
								if (keyParts1.Count() > 0 && keyParts1[0].Length > 0)
								{
									AppDictionaryName = keyParts1[0];

									// A path holding only the app name leaves nothing to resolve
									// after the app dictionary.
									pcKeyPath = (keyParts1[0].Length + 1 > pcKeyPath.Length)
										? string.Empty
										: pcKeyPath.Substring(keyParts1[0].Length + 1);
								}
							}
							else     //  handle portions passed in as /comp/app/...
							{
								string[] keyParts1 = pcKeyPath.Split("/".ToCharArray());
								string pcKp = string.Empty;

								// Two or more segments set both the company and the app name; a
								// single segment sets only the company and leaves the app name
								// empty.
								if (keyParts1.Count() > 1 && keyParts1[1] != string.Empty)
								{
									CompanyDictionaryName = LookupCollectionNameMethod (keyParts1[0], station);
									AppDictionaryName = LookupCollectionNameMethod (keyParts1[1], station);

									pcKp = string.Format("{0}/{1}/", keyParts1[0], keyParts1[1]);
								}
								else if (keyParts1.Count() > 0 && keyParts1[0] != string.Empty)
								{
									CompanyDictionaryName = LookupCollectionNameMethod (keyParts1[0], station);
									AppDictionaryName = string.Empty;

									pcKp = keyParts1[0];
								}

								// Keeps whatever follows the consumed company and app segments;
								// for "comp/app/sec" that is "sec".
								pcKeyPath = (pcKp.Length > pcKeyPath.Length)
									? string.Empty
									: pcKeyPath.Substring(pcKp.Length);
							}
						}
						else
						{
							// Example "../sec" becomes "/sec" with the default company and app
							// names; the leading "/" is removed later when empty split parts are
							// filtered out.
							pcKeyPath = pcKeyPath.Substring(2);

							if (pcKeyPath.EndsWith("/"))
							{
								pcKeyPath = pcKeyPath.Substring(0, pcKeyPath.Length - 1);
							}
						}
						// In read mode this returns ObjectId.Null when either dictionary is
						// missing, and the check below then stops any recursion.
						CurrentParentDictionaryOid = GetAppDictionaryOid(CompanyDictionaryName, AppDictionaryName, Write);
					}
					else
					{
						TransactionManager trMgr = HostApplicationServices.WorkingDatabase.TransactionManager;
						Transaction trns = trMgr.StartTransaction();

						using (trns)
						{
							// The parent is opened for write only in write mode, because a missing
							// child can be added to it only then.
							DBDictionary dbDict = (DBDictionary)trns.GetObject(CurrentParentDictionaryOid, (Write ? OpenMode.ForWrite : OpenMode.ForRead));

							if (dbDict != null)
							{
								using (dbDict)
								{
									// Empty parts are dropped, so doubled or leading slashes do
									// not produce empty names.
									string[] keyParts2 = pcKeyPath.Split("/".ToCharArray()).Where(s => s.Trim() != string.Empty).ToArray();

									string pcCurrNameOrKey = ((keyParts2 != null && keyParts2.Count() > 0)
										? LookupCollectionNameMethod (keyParts2[0], station)
										: string.Empty);

									if (pcCurrNameOrKey != string.Empty)
									{
										if (dbDict.Contains(pcCurrNameOrKey))
										{
											// An existing child is reused whether or not Write is
											// set.
											CurrentParentDictionaryOid = dbDict.GetAt(pcCurrNameOrKey);
										}
										else if (Write)
										{
											// The new child dictionary is stored under the
											// resolved name and registered, giving it an id the
											// next level can open.
											DBDictionary dictAddition = new DBDictionary();
											dbDict.SetAt(pcCurrNameOrKey, dictAddition);
											trns.AddNewlyCreatedDBObject(dictAddition, true);

											CurrentParentDictionaryOid = dictAddition.ObjectId;
										}
										else
										{
											// Read mode ends the descent at the first missing
											// level.
											CurrentParentDictionaryOid = ObjectId.Null;
										}

										// Drops the segment just resolved and the "/" separators
										// around it. For "sec/sub", that leaves "sub".
										int pcKeyLen = pcKeyPath.IndexOf(keyParts2[0]) + keyParts2[0].Length;

										pcKeyPath = pcKeyPath.Substring(pcKeyLen).TrimStart('/');
									}

									trns.Commit();
								}

								dbDict = null;
							}
						}
					}
					// Recurses while path remains and a dictionary was found; each call consumes
					// one segment.
					if (pcKeyPath != string.Empty && !CurrentParentDictionaryOid.IsNull)
					{
						objId = GetXRecordParentCollection(pcKeyPath, CurrentParentDictionaryOid, LookupCollectionNameMethod, Write, station);
					}
					else
					{
						objId = CurrentParentDictionaryOid;
					}
				}
				catch (System.Exception)
				{
					// Any exception during resolution makes the whole call return ObjectId.Null.
					objId = ObjectId.Null;
				}
			}

			return objId;
		}

		/// <summary>
		/// Splits the key and removes only its last segment from the parent dictionary; a key
		/// ending in "/" leaves an empty last segment and nothing is removed.
		/// </summary>
		public static void EraseXRecord(string key, LookupCollectionNameDelegate LookupCollectionNameMethod, double station)
		{
			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod(LookupCollectionNameMethod);

			string Path = GenericXRecordUtilities.GetKeyPathFromKey(ref key, LookupCollectionNameMethod, station);

			string[] Keys = (key == string.Empty) ? null : new string[] { key };

			// EraseXRecords resolves the path with Write true, so missing dictionaries on the path
			// are created even though only a removal follows.
			EraseXRecords(Path, Keys, LookupCollectionNameMethod, station);
		}

		/// <summary>
		/// Finds or, when Write is true, creates the app dictionary inside the named company
		/// dictionary; it returns ObjectId.Null when either level is missing in read mode.
		/// </summary>
		private static ObjectId GetAppDictionaryOid(string CompanyDictionaryName, string AppDictionaryName, bool Write)
		{
			ObjectId objectId = ObjectId.Null;

			TransactionManager trMgr = HostApplicationServices.WorkingDatabase.TransactionManager;
			Transaction trns = trMgr.StartTransaction();

			DBDictionary appDict = null;

			using (trns)
			{
				// The company dictionary comes back open inside this transaction, and the using
				// block below disposes it.
				DBDictionary dictionary = GetCompanyDictionary(trns, CompanyDictionaryName, Write);

				if (dictionary != null)
				{
					using (dictionary)
					{
						if (dictionary.Contains(AppDictionaryName))
						{
							objectId = dictionary.GetAt(AppDictionaryName);
						}
						else if (Write)
						{
							appDict = new DBDictionary();
							dictionary.SetAt(AppDictionaryName, appDict);
							trns.AddNewlyCreatedDBObject(appDict, true);

							objectId = appDict.ObjectId;
						}
					}

					dictionary = null;
				}

				// The commit happens whether or not anything was created.
				trns.Commit();

				if (appDict != null)
				{
					appDict.Dispose();
					appDict = null;
				}
			}

			trns = null;

			return objectId;
		}

		/// <summary>
		/// Opens the named objects dictionary and returns the named child opened in the caller's
		/// transaction, creating the child when Write is true; it returns null when the child is
		/// missing in read mode, and the caller owns the returned object.
		/// </summary>
		private static DBDictionary GetCompanyDictionary(Transaction tr, string DictionaryName, bool Write)
		{
			DBDictionary dbDictionary = null;

			DBDictionary dictionary = (DBDictionary)tr.GetObject(HostApplicationServices.WorkingDatabase.NamedObjectsDictionaryId, (Write ? OpenMode.ForWrite : OpenMode.ForRead));

			if (dictionary != null)
			{
				using (dictionary)
				{
					if (dictionary.Contains(DictionaryName))
					{
						dbDictionary = (DBDictionary)tr.GetObject(dictionary.GetAt(DictionaryName), (Write ? OpenMode.ForWrite : OpenMode.ForRead));
					}
					else if (Write)
					{
						dbDictionary = new DBDictionary();
						dictionary.SetAt(DictionaryName, dbDictionary);
						tr.AddNewlyCreatedDBObject(dbDictionary, true);
					}
				}
			}

			dictionary = null;

			return dbDictionary;
		}

		/// <summary>
		/// Returns the entry name and joined text for each requested key that holds an Xrecord; it
		/// returns null when Keys is empty, the path is missing or no key matches. Keys are matched
		/// exactly and are not passed through the lookup.
		/// </summary>
		public static Dictionary<string, string> GetXRecords(string Path, IEnumerable<string> Keys, LookupCollectionNameDelegate LookupCollectionNameMethod, double station)
		{
			Dictionary<string, string> keyValuePairs = null;

			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod(LookupCollectionNameMethod);

			if (Keys != null && Keys.Count() > 0)
			{
				// Write is false, so a missing path level leaves collectionOID null and the method
				// returns null.
				ObjectId collectionOID = GetXRecordParentCollection(Path, ObjectId.Null, LookupCollectionNameMethod, false, station);

				TransactionManager trMgr = HostApplicationServices.WorkingDatabase.TransactionManager;
				using (Transaction trns = trMgr.StartTransaction())
				{
					DBDictionary dbDict = null;
					DBObject obj = null;
					Xrecord xRec = null;
					try
					{
						if (!collectionOID.IsNull)
						{
							dbDict = (DBDictionary)trns.GetObject(collectionOID, OpenMode.ForWrite);
						}

						if (dbDict != null)
						{
							foreach (string key in Keys)
							{
								if (dbDict.Contains(key))
								{
									// Entries that are not Xrecords, such as child dictionaries,
									// are skipped.
									obj = trns.GetObject(dbDict.GetAt(key), OpenMode.ForRead);

									xRec = obj as Xrecord;
									if (xRec != null)
									{
										if (keyValuePairs == null)
											keyValuePairs = new Dictionary<string, string>();

										IEnumerable<Object> objects = xRec.Data.Cast<TypedValue>().Select(tv => tv.Value);

										StringBuilder result = new StringBuilder();
										if (objects != null && objects.Count() > 0)
										{
											foreach (var obj2 in objects)
											{
												if (result.Length > 0)
													result.Append("|");
												// Values are joined with "|"; an Xrecord holding "a"
												// and 5 yields "a|5", and one written by
												// SetXRecordData yields its single text unchanged.
												result.Append(obj2.ToString());
											}
										}
										// A key repeated in Keys makes Add throw; the catch ends
										// the loop and the pairs gathered so far are returned.
										keyValuePairs.Add(key, result.ToString());
										result.Length = 0;
										result = null;
									}
								}
							}
						}
					}
					catch
					{
					}
					finally
					{
						// Commits in finally even after a swallowed exception, which ends the loop
						// early.
						trns.Commit();

						if (xRec != null)
						{
							xRec.Dispose();
							xRec = null;
						}
						if (dbDict != null)
						{
							dbDict.Dispose();
							dbDict = null;
						}
					}
				}
			}

			return keyValuePairs;
		}

		/// <summary>
		/// Removes each listed entry from the dictionary at Path; names that are absent are
		/// ignored, and names are used as given, without the lookup.
		/// </summary>
		public static void EraseXRecords(string Path, IEnumerable<string> Keys, LookupCollectionNameDelegate LookupCollectionNameMethod, double station)
		{
			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod(LookupCollectionNameMethod);

			if (Keys != null && Keys.Count() > 0)
			{
				// Write is true, so missing dictionaries along Path are created before the
				// removal.
				ObjectId oId = GetXRecordParentCollection(Path, ObjectId.Null, LookupCollectionNameMethod, true, station);

				TransactionManager trMgr = HostApplicationServices.WorkingDatabase.TransactionManager;
				using (Transaction trns = trMgr.StartTransaction())
				{
					DBDictionary dbDict = null;
					try
					{
						if (!oId.IsNull)
						{
							dbDict = (DBDictionary)trns.GetObject(oId, OpenMode.ForWrite);
						}

						if (dbDict != null)
						{
							foreach (var key in Keys)
							{
								// remove old if there
								if (dbDict.Contains(key))
								{
									dbDict.Remove(key);
								}
							}
						}
					}
					catch
					{
					}
					finally
					{
						trns.Commit();

						if (dbDict != null)
						{
							dbDict.Dispose();
							dbDict = null;
						}
					}
				}
			}
		}

		/// <summary>
		/// Writes each pair as a single-text Xrecord under its key in the dictionary at Path,
		/// creating missing path levels first and replacing existing entries of the same name.
		/// </summary>
		public static void SetXRecords(string Path, Dictionary<string, string> KeysAndVals, LookupCollectionNameDelegate LookupCollectionNameMethod, double station)
		{
			LookupCollectionNameMethod = ValidateLookupCollectionNameMethod(LookupCollectionNameMethod);

			if (KeysAndVals != null && KeysAndVals.Count > 0)
			{
				ObjectId oId = GetXRecordParentCollection(Path, ObjectId.Null, LookupCollectionNameMethod, true, station);

				TransactionManager trMgr = HostApplicationServices.WorkingDatabase.TransactionManager;
				using (Transaction trns = trMgr.StartTransaction())
				{
					DBDictionary dbDict = null;
					Xrecord xRec = null;
					try
					{
						if (!oId.IsNull)
						{
							dbDict = (DBDictionary)trns.GetObject(oId, OpenMode.ForWrite);
						}

						if (dbDict != null)
						{
							// Keys in a Dictionary are unique, so each name is written at most
							// once per call.
							foreach (var kv in KeysAndVals)
							{
								// remove old if there
								if (dbDict.Contains(kv.Key))
								{
									dbDict.Remove(kv.Key);
								}

								// The value is stored as a single text typed value, in the same
								// form as SetXRecordData, so GetXRecords returns it unchanged.
								TypedValue tv = new TypedValue((int)DxfCode.Text, kv.Value);
								xRec = new Xrecord();
								xRec.Data = new ResultBuffer(tv);
								dbDict.SetAt(kv.Key, xRec);
								trns.AddNewlyCreatedDBObject(xRec, true);
							}
						}
					}
					catch (System.Exception)
					{
					}
					finally
					{
						trns.Commit();

						if (xRec != null)
						{
							xRec.Dispose();
							xRec = null;
						}
						if (dbDict != null)
						{
							dbDict.Dispose();
							dbDict = null;
						}
					}
				}
			}
		}
	}

}
