/*
 * Imports a DataTable of spreadsheet rows into the inventory database through one ModelDBInventory
 * context per call. KlasseSchImportToDBBasis clears the borrowing tables, then for each row maps
 * an exemplar, lets decideStatus set its holder and whereabouts or drop it, links it to an
 * existing or new lernmittel and saves. It then creates the holder and group membership through
 * services resolved from the Unity container. BestandImportToDBBasis clears exemplars and
 * lernmittel and adds one lernmittel per row. Both report progress through PushStatusBar as (total
 * rows, counter).
 */
using System;
using System.Data;
using System.Linq;
using System.Reflection;
using EFDBConnection.GetData;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using Unity;
using Unity.Resolution;

namespace EFDBConnection.Import
{
	internal class ExcelImportAtlantis
	{
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		private readonly IUnityContainer _container;
		/// <summary>
		/// Progress callback taking (total rows, counter); it may be null, and both import methods
		/// check it before each call.
		/// </summary>
		private Action<int, int> pushStatusBar;

		public ExcelImportAtlantis(IUnityContainer cont, Action<int, int> pushStatusBar)
		{
			_container = cont;
			PushStatusBar = pushStatusBar;
		}

		public Action<int, int> PushStatusBar
		{
			get => pushStatusBar;
			set => pushStatusBar = value;
		}

		/// <summary>
		/// Services are resolved once per call; all entity changes go through the local context,
		/// while persons and groups are written by the services.
		/// </summary>
		public void KlasseSchImportToDBBasis(DataTable schimp)
		{
			IPraktikantenService servSchueler = _container.Resolve<IPraktikantenService>();
			ILernmittelService servLernmittel = _container.Resolve<ILernmittelService>();
			IPersonenService servPersonen = _container.Resolve<IPersonenService>();
			IGruppenService servGruppen = _container.Resolve<IGruppenService>();
			ILogbuchService servLogBook = _container.Resolve<ILogbuchService>();

			using (ModelDBInventory context = new ModelDBInventory())
			{
				//--------------------------------------------------------
				// area remove all messagebox

				try
				{
					// Rows of all seven tables are removed and saved together, so one failing
					// removal keeps every table as it was.
					context.BU_Besta.RemoveRange(context.BU_Besta.ToList());
					context.BU_Indi.RemoveRange(context.BU_Indi.ToList());
					context.BU_Gruppe_Personen.RemoveRange(context.BU_Gruppe_Personen.ToList());
					context.BU_Mahnwesen.RemoveRange(context.BU_Mahnwesen.ToList());
					context.BU_Gruppe.RemoveRange(context.BU_Gruppe.ToList());
					context.BU_Praktikant.RemoveRange(context.BU_Praktikant.ToList());
					context.BU_Log.RemoveRange(context.BU_Log.ToList());
					context.SaveChanges();
				}
				catch (Exception ex)
				{
					// On failure, every tracked entry is reloaded from the database so the pending
					// removals are dropped; after the dialog the row import still runs on top of
					// the existing data.
					foreach (var entry in context.ChangeTracker.Entries().ToList())
					{
						entry.Reload();
					}

					//---------------------------------------------------------
					// area add messagebox

					_container.Resolve<IDialogService>().ShowException(ex, DialogImage.Error);
				}

				//-------------------------------------------------------
				// area add SchüIdLr and LegiTras

				int z = 0;
				foreach (DataRow row in schimp.Rows)
				{
					// Called before the counter is raised, so three rows report (3,0), (3,1),
					// (3,2).
					if (PushStatusBar != null)
					{
						PushStatusBar(schimp.Rows.Count, z);
					}
					z++;

					// A missing column leaves its value empty; an empty status_buch selects the
					// stock case in decideStatus.
					string schid = "";
					string lehid = "";
					string verbleib = "";
					if (row.Table.Columns.Contains("schid"))
					{ schid = row["schid"].ToString(); }
					if (row.Table.Columns.Contains("lehid"))
					{ lehid = row["lehid"].ToString(); }
					if (row.Table.Columns.Contains("status_buch"))
					{ verbleib = row["status_buch"].ToString(); }

					est_exemplar legiTra = Mapping.MapExemplar(row);

					//---------------------------------------------------------
					//---------------------------------------------------------
					// set personen id 

					//---------------------------------------------------------
					// Person -> Ausleihe

					decideStatus(servLogBook, schid, lehid, ref legiTra, verbleib);

					// decideStatus has set legiTra to null for ABGESCH and VERK rows, which adds
					// nothing for that row.
					if (legiTra != null)
					{
						try
						{
							// The log message is written before the exemplar is added to the
							// context.
							servLogBook.WriteLogMessage(legiTra, VorgangVergabe.Bestandimport, enumLernmittelZustand.Neuwertig);
							context.BU_Indi.Add(legiTra);

							string bid = "";
							if (row.Table.Columns.Contains("lmid"))
							{
								bid = row["lmid"].ToString();
							}

							string isbntmp = "";
							if (row.Table.Columns.Contains("isbn"))
							{
								isbntmp = row["isbn"].ToString();
							}

							string tit1 = "";
							if (row.Table.Columns.Contains("titel1"))
							{
								tit1 = row["titel1"].ToString();
							}

							// Only the first line of a multi-line title becomes buchtitel1; "Mathe
							// 5\r\nHeft" splits into "Mathe 5\r" and "Heft", so bt2 is "Mathe 5 "
							// with the carriage return turned into a space. Split always yields at
							// least one element, so result[0] exists even for an empty title.
							string[] result = tit1.Split('\n');
							string bt2 = result[0].Replace(Environment.NewLine, "").Replace('\r', ' ');

							// With a title, an existing lernmittel is matched by lmid against
							// buchid, and a new one gets the first title line plus an optional
							// second line as buchtitel2.
							if (!string.IsNullOrEmpty(tit1))
							{
								// ist in Buch bereits vorhanden
								est_lernmittel lernM = context.BU_Besta.Where(s => s.buchid == bid).FirstOrDefault();

								if (lernM != null)
								{
									legiTra.lernmittel = lernM;
									legiTra.buchid = lernM.buchid;
									lernM.exemplare.Add(legiTra);
								}
								else
								{
									lernM = Mapping.MapLernmittel(row);
									lernM.buchtitel1 = bt2;
									legiTra.lernmittel = lernM;
									try
									{
										if (result.Length > 1)
										{ lernM.buchtitel2 = result[1].Replace(Environment.NewLine, "").Replace('\r', ' '); }
									}
									catch (Exception) { }
									// Zusätzliches Anlegen des Buches
									legiTra.buchid = lernM.buchid;
									lernM.exemplare.Add(legiTra);
									context.BU_Besta.Add(lernM);
								}
							}
							else
							{
								// tit1 is empty in this branch, so the lookup matches a lernmittel
								// whose buchtitel1 is the empty string.
								if (string.IsNullOrEmpty(isbntmp))
								{
									// ohne Titel und ohne ISBN
									// ist in Buch bereits vorhanden
									est_lernmittel lernM = context.BU_Besta.Where(s => s.buchtitel1 == tit1).FirstOrDefault(); // Es kann mehrere Buecher mit dem gleichem Titel (aber mehreren ISBN) geben

									if (lernM != null)
									{
										legiTra.buchid = lernM.buchid;
										lernM.exemplare.Add(legiTra); // Zusaetzliches Hinzufuegen des Exemplares zum Buch
									}
									else
									{
										// nicht im Buch vorhanden - ggf Zusaetzlich
										lernM = Mapping.MapLernmittel(row);
										lernM.exemplare.Add(legiTra);
										legiTra.buchid = lernM.buchid;
										context.BU_Besta.Add(lernM);
									}
								}
								else
								{
									// ohne Titel aber mit ISBN
									// ist in Buch bereits vorhanden
									est_lernmittel lernM = context.BU_Besta.Where(s => s.isbnnr == isbntmp).FirstOrDefault();

									if (lernM != null)
									{
										legiTra.buchid = lernM.buchid;
										lernM.exemplare.Add(legiTra);
									}
									else
									{
										lernM = Mapping.MapLernmittel(row);
										lernM.exemplare.Add(legiTra);
										legiTra.buchid = lernM.buchid;
										context.BU_Besta.Add(lernM);
									}
								}
							}

							// Saving per row means a failing row loses only its own changes.
							context.SaveChanges();
						}
						catch (Exception e)
						{
							log.Error(e);
							// Added and Modified entries are detached so the next SaveChanges does
							// not try them again; entries in other states stay tracked.
							foreach (var entry in context.ChangeTracker.Entries().Where(en => en.State == System.Data.Entity.EntityState.Added || en.State == System.Data.Entity.EntityState.Modified).ToList())
							{
								entry.State = System.Data.Entity.EntityState.Detached;
							}
						}

						// The holder is looked up by schid and created only if absent and the
						// exemplar has a non-empty personid.
						if (context.BU_Praktikant.Where(s => s.id == schid).FirstOrDefault() == null && !string.IsNullOrEmpty(legiTra.personid))
						{
							Praktikant schuTemp = new Praktikant();

							//---------------------------------------------------------
							// area first create schueler/Lehrer to Ausleihe

							if (!string.IsNullOrEmpty(schid))
							{
								//---------------------------------------------------------
								// area dazu Schüler dazu

								if (row.Table.Columns.Contains("schname"))
								{
									schuTemp.Vorname = row["schname"].ToString();
								}
								if (row.Table.Columns.Contains("name_1"))
								{
									schuTemp.Name = row["name_1"].ToString();
								}

								// When both schid and lehid are set, the same object is saved
								// again below as teacher, keeping name_1 as Name if there is no
								// lehname column.
								schuTemp.Id = schid;
								servSchueler.SaveUpdatePraktikant(schuTemp);
							}

							//---------------------------------------------------------
							// area create lehrer

							if (!string.IsNullOrEmpty(lehid))
							{
								//---------------------------------------------------------
								// area dazu Lehrer dazu

								schuTemp.Vorname = "Lehrer:";
								if (row.Table.Columns.Contains("lehname"))
								{
									schuTemp.Name = row["lehname"].ToString();
								}

								schuTemp.Id = lehid;
								servSchueler.SaveUpdatePraktikant(schuTemp);
							}

							if (schuTemp != null)
							{
								string klasseN = "";
								if (row.Table.Columns.Contains("klasse"))
								{
									klasseN = row["klasse"].ToString();
								}

								// The class name selects the group; a missing group is created
								// with Jahrgang "Atlantis-Import", and the id returned by
								// InsertGruppe is set before the person is added.
								Gruppe Gr = servGruppen.GetGruppeByName(klasseN);
								if (Gr != null)
								{
									servGruppen.InsertPersonInGruppe(Gr, schuTemp);
								}
								else
								{
									Gruppe grpErz = new Gruppe
									{
										Bezeichnung = klasseN,
										Jahrgang = "Atlantis-Import"
									};
									grpErz.Id = servGruppen.InsertGruppe(grpErz);
									servGruppen.InsertPersonInGruppe(grpErz, schuTemp);
								}
							}
						}
					}

					// Runs for every row, including skipped ones.
					context.SaveChanges();
				}
			}
		}

		/// <summary>
		/// Sets personart and personid from the ids, then adjusts or discards the exemplar by
		/// status; ex is passed by ref so a discard reaches the caller as null.
		/// </summary>
		private static void decideStatus(ILogbuchService servLogb, string schid, string lehid, ref est_exemplar ex, string statusVergabe)
		{
			// persoart
			if (string.IsNullOrEmpty(lehid))
			{
				// lehid wins over schid: a row with both becomes Lehrer with personid lehid; a row
				// with neither goes to the Container.
				if (!string.IsNullOrEmpty(schid))
				{
					//---------------------------------------------------------
					// area set personart + id

					ex.personart = PersonArt.Schueler;
					ex.personid = schid;
				}
				else
				{
					ex.personart = PersonArt.Container;
					ex.personid = "";
				}
			}
			else
			{
				ex.personart = PersonArt.Lehrer;
				ex.personid = lehid;
			}


			//--------------------------------------------------------
			// set verbleib 
			switch (statusVergabe)
			{
				// ABGESCH and VERK set ex to null, so the caller adds nothing for the row.
				case "ABGESCH":
					// ist keine Ausleihe sondern ein Abgang
					ex = null;
					break;
				case "AUSLEIH":
					ex.verbleib = Verbleib.AUF_SCHULE;
					break;
				// RUECK overrides the holder chosen above and puts the exemplar back in the
				// Container with both dates reset.
				case "RUECK":
					//---------------------------------------------------------
					// area Rückgabe kommt nicht vor in eigener Ausleihe

					ex.verbleib = Verbleib.CONTAINER;
					ex.personart = PersonArt.Container;
					ex.ausleihdatum = new DateTime(1900, 1, 1).Date;
					ex.rueckdatum = new DateTime(1900, 1, 1).Date;
					ex.personid = string.Empty;
					break;
				case "VERK":
					// Verkauf
					ex = null;
					break;
				// VERSCHW keeps the dates from the mapping but removes the holder.
				case "VERSCHW":
					ex.verbleib = Verbleib.VERSCHOLLEN;
					ex.personart = PersonArt.Container;
					ex.personid = string.Empty;
					break;
				// An empty status marks stock: Container, zustand Bestandsbuch, no holder and the
				// same reset dates as RUECK. Any status not listed keeps the holder and mapped
				// values.
				case "":
					ex.verbleib = Verbleib.CONTAINER;
					ex.zustand = enumLernmittelZustand.Bestandsbuch;
					ex.personart = PersonArt.Container;
					ex.personid = "";
					ex.ausleihdatum = new DateTime(1900, 1, 1).Date;
					ex.rueckdatum = new DateTime(1900, 1, 1).Date;
					break;
			}
		}

		/// <summary>
		/// Replaces all stock data: exemplars are removed before lernmittel and saved before the
		/// rows are added, with no catch, so exceptions reach the caller.
		/// </summary>
		public void BestandImportToDBBasis(DataTable schimp)
		{
			ILernmittelService servLernmittel = _container.Resolve<ILernmittelService>();

			using (ModelDBInventory context = new ModelDBInventory())
			{
				context.BU_Indi.RemoveRange(context.BU_Indi.ToList());
				context.BU_Besta.RemoveRange(context.BU_Besta.ToList());
				context.SaveChanges();

				//--------------------------------------------------------
				// area add SchüIdLr and LegiTras

				int z = 0;

				foreach (DataRow row in schimp.Rows)
				{
					// Raised before reporting, so three rows report (3,1), (3,2), (3,3).
					z++;

					est_lernmittel legiMit = Mapping.MapLernmittel(row);

					context.BU_Besta.Add(legiMit);
					// Each lernmittel is saved on its own; an exception here stops the import with
					// earlier rows kept.
					context.SaveChanges();

					if (PushStatusBar != null)
					{
						PushStatusBar(schimp.Rows.Count, z);
					}
				}

				context.SaveChanges();
			}
		}
	}

}
