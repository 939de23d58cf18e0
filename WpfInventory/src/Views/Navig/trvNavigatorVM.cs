/*
 * Backs a navigator tree whose top nodes (KlaGrupVM) each wrap a class or group, whose children
 * are person nodes (PersonVM), which in turn hold item nodes (LernmittelVM). A caller first fills
 * TopNode through InitNavigatorWithSchuljahr; most other methods walk TopNode and do nothing, or
 * return null or false, while it is null. Filtering never removes nodes: it sets IsCollapsed on
 * person nodes, and FilterBeenden clears that flag again. Outside selections arrive as events
 * carrying a class, a person or an Exemplar, are matched by Bezeichnung or Id, and fall back to a
 * lookup through the person service that reports by info message. Clicks in the tree come back
 * through TreeViewChangedCommand, which updates the current class, person and item, the status
 * text and the three navigator events.
 */
using EFEntities;
using InventoryBibliothek;
using Timer = System.Timers.Timer;
using InventoryDBLib;
using Entities;
using Business;
using WpfInventory.Views.Navig;
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Timers;
using System.Windows;
using WpfInventory.Helpers;
using InterfacesService;
using WpfInventory.Common.Infrastructure;
using log4net;
using Unity;

namespace WpfInventory.Views.Navig
{
	/// <summary>
	/// Derives from ObservableObject, so only the TopNode and statusText setters notify bindings
	/// through RaisePropertyChanged; the other properties change silently.
	/// </summary>
	public class trvNavigatorVM : ObservableObject
	{
		#region fields

		readonly IDialogService _dialogService;
		readonly ILernmittelService _lernmittelService;
		readonly IPersonenService _personenService;
		readonly IDataService _dataService;

		/// <summary>
		/// Taken only by FilterNavigator around FilterAnwenden; the other walks over TopNode do not
		/// lock.
		/// </summary>
		object lockObject = new object();
		IUnityContainer _Container;
		IInfoMsgRepository _InfoMsgRepo;
		InvBase _aktuellesItem;
		private MetaKlasse _aktuelleKlasse;
		private Person _aktuellePerson;
		private DateTime? _minDatum = new DateTime(1900, 2, 1);
		/// <summary>
		/// Raised at the end of every DoTreeViewChanged(object) call, with the clicked node as
		/// sender and aktuellesItem as argument.
		/// </summary>
		public event EventHandler<InvBase> NavigatorNewItemSelected;
		public event EventHandler<PersonVM> NavigatorNewPersonSelected;
		public event EventHandler<LernmittelExemplareEventArgs> NavigatorNewExemplarSelected;
		/// <summary>
		/// FilterNavigator sets this field directly, which does not reach the class nodes; only the
		/// FilterActive setter also copies it to every KlaGrupVM. ReadAllPersons refuses to load
		/// while it is true.
		/// </summary>
		private bool _FilterActive;
		private ObservableCollection<KlaGrupVM> _topNodeVM;
		private string _ident = "tvBasis";

		#endregion fields

		#region Properties

		/// <summary>
		/// This property, aktuelleKlasse and aktuellePerson raise no PropertyChanged;
		/// DoTreeViewChanged sets them, and ReceiveListOfLernmittel also overwrites the backing
		/// field.
		/// </summary>
		public InvBase aktuellesItem
		{
			get { return _aktuellesItem; }
			set
			{
				_aktuellesItem = value;
			}
		}
		public MetaKlasse aktuelleKlasse
		{
			get { return _aktuelleKlasse; }
			set { _aktuelleKlasse = value; }
		}

		public Person aktuellePerson
		{
			get { return _aktuellePerson; }
			set { _aktuellePerson = value; }
		}
		public bool FilterActive
		{
			get { return _FilterActive; }
			// The field is written before SetAllKlassenFilterAktive runs, because that method
			// reads the field, not the value.
			set { _FilterActive = value; SetAllKlassenFilterAktive(); }
		}

		/// <summary>
		/// Replacing the whole collection notifies bindings here; adding or removing nodes is
		/// reported by the ObservableCollection itself.
		/// </summary>
		public ObservableCollection<KlaGrupVM> TopNode
		{
			get
			{
				return _topNodeVM;
			}

			set
			{
				_topNodeVM = value;
				RaisePropertyChanged("TopNode");
			}
		}

		#endregion Properties

		#region Methods

		/// <summary>
		/// Loads every class's persons first, then does a case-insensitive substring match over
		/// nine text fields of each Person. Returns null for a null or empty search string, a null
		/// TopNode, or when the matching throws, and an empty list when nothing matches. Example:
		/// "Ber" becomes "ber" and matches a person whose Ort is "Berlin".
		/// </summary>
		public List<InvBase> SucheNavigator(string suchstring)
		{
			if (!String.IsNullOrEmpty(suchstring) && _topNodeVM != null)
			{
				try
				{
					// A failed load is only logged and the search runs over whatever is already
					// loaded.
					ReadAllPersons();
				}
				catch (Exception ex)
				{
					log.Error("#bopdsh3623uefws", ex);
				}
				try
				{
					string suchLower = suchstring.ToLower();
					// Reads the MetaKlasse Personen lists rather than the PersonVM nodes, so
					// persons hidden by a filter still match; null entries are dropped.
					List<Person> allePersonen = _topNodeVM.ToList()
						.Select(kg => kg.KlasseOderGruppe).ToList()
						.SelectMany(s => s.Personen).ToList()
						.Where(s => s != null).ToList();
					List<InvBase> treffer = new List<InvBase>();
					foreach (Person prs in allePersonen)
					{
						// The ?. with ?? false makes a null field count as no match instead of
						// throwing.
						if ((prs.Bezeichnung?.ToLower().Contains(suchLower) ?? false) ||
							(prs.Strasse?.ToLower().Contains(suchLower) ?? false) ||
							(prs.Id?.ToLower().Contains(suchLower) ?? false) ||
							(prs.AusweisNr?.ToLower().Contains(suchLower) ?? false) ||
							(prs.Ort?.ToLower().Contains(suchLower) ?? false) ||
							(prs.PLZ?.ToLower().Contains(suchLower) ?? false) ||
							(prs.Ortsteil?.ToLower().Contains(suchLower) ?? false) ||
							(prs.Telefon?.ToLower().Contains(suchLower) ?? false) ||
							(prs.eMail?.ToLower().Contains(suchLower) ?? false))
						{
							treffer.Add(prs);
						}
					}
					return treffer;
				}
				catch (Exception ex)
				{
					log.Error("#püopuz854hg", ex);
				}
			}
			return null;
		}

		/// <summary>
		/// Only stores the services and wires the command; TopNode stays null until an Init method
		/// runs.
		/// </summary>
		public trvNavigatorVM(IPersonenService personenService, ILernmittelService u_ls, IDataService u_ds, IDialogService u_dialogs, IUnityContainer u_cont, IInfoMsgRepository u_InfoMsgRepo)
		{
			_InfoMsgRepo = u_InfoMsgRepo;
			_personenService = personenService;
			_lernmittelService = u_ls;
			_Container = u_cont;
			_dialogService = u_dialogs;
			_dataService = u_ds;
			TreeViewChangedCommand = new RelayCommand(DoTreeViewChanged, canDoTreeViewChanged);
		}

		public override void AnmeldenAnCommands()
		{
		}

		/// <summary>
		/// Matches on Bezeichnung and returns the first hit, or null. TopNode must already be set,
		/// since it is enumerated without a null check.
		/// </summary>
		public MetaKlasse GetKlasseOrGruppeByID(string KlassenKZ)
		{
			foreach (KlaGrupVM kgvm in TopNode)
			{
				MetaKlasse mtkl = kgvm.KlasseOderGruppe;
				if (mtkl.Bezeichnung == KlassenKZ)
				{
					return mtkl;
				}
			}
			return null;
		}

		/// <summary>
		/// Installs a progress callback on the person service that shares the status bar resolved
		/// under "SBCommands". The captured globalMerker resets the start value only when the first
		/// argument changes, then steps by the second. Example: startValue 12, then calls (30,1),
		/// (30,2), (40,3): start is set to 12, 30 and 40, and three steps of 1, 2 and 3 follow.
		/// </summary>
		public void SetPushStatusBar(int startValue)
		{
			Commands sbtsCmds = _Container.Resolve<Commands>("SBCommands");
			sbtsCmds.ProgressBarSetStartValues(startValue);
			int globalMerker = 0;

			_personenService.PushStatusBar = delegate (int int1, int int2)
			{
				if (globalMerker != int1)
				{
					globalMerker = int1;
					sbtsCmds.ProgressBarSetStartValues(int1);
				}

				sbtsCmds.ProgressBarMakeOneStep(int2);
			};
		}

		public void InitNavigatorWithNull()
		{
			TopNode = null;
		}

		/// <summary>
		/// Sizes the progress bar by the number of classes and builds one KlaGrupVM per MetaKlasse
		/// in array order; an empty array gives an empty tree.
		/// </summary>
		public  void InitNavigatorWithSchuljahr(MetaKlasse[] tmpMetaKlassen)
		{
			SetPushStatusBar(tmpMetaKlassen.Length);
			TopNode = new ObservableCollection<KlaGrupVM>(tmpMetaKlassen.Select(klagrup => new KlaGrupVM(klagrup, _lernmittelService,_dataService, _personenService)).ToList());
        }

		/// <summary>
		/// A null filter leaves the tree as it is. Because the field is set rather than the
		/// property, the class nodes' FilterActive is not updated.
		/// </summary>
		public void FilterNavigator(objFilterNavigator filter)
		{
			// create a new filter
			if (filter != null)
			{
				_FilterActive = true;
				lock (lockObject)
				{
					FilterAnwenden(filter);
				}
			}
		}

		/// <summary>
		/// Requires both Id and personArt to match, and searches only person nodes already loaded,
		/// so a class whose children were never loaded yields null.
		/// </summary>
		public PersonVM FindPerson(string PersonId, PersonArt personArt)
		{
			if (TopNode != null)
			{
				foreach (KlaGrupVM kgvm in TopNode)
				{
					foreach (PersonVM prsvm in kgvm.Children)
					{
						if (prsvm.objPerson.Id == PersonId && prsvm.objPerson.personArt == personArt)
						{
							return prsvm;
						}
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Expands every class and first makes each person visible again, then checks the rules in
		/// a fixed order; a rule that ends with continue decides the person and skips all later
		/// rules. Rules can only hide a person or leave it visible.
		/// </summary>
		private void FilterAnwenden(objFilterNavigator filter)
		{
			if (TopNode != null)
			{
				// go threw all Klasas 
				foreach (KlaGrupVM kgvm in TopNode)
				{
					kgvm.IsExpanded = true;
					// go threw all persons in all klassen
					foreach (PersonVM prsvm in kgvm.Children)
					{
						prsvm.IsCollapsed = false;
						// SchuelerOhneLM hides persons without item nodes and settles those with
						// items as visible; SchuelerMitLM does the reverse. With both flags set,
						// every person ends up hidden.
						if (prsvm.Children.Count == 0)
						{
							// keine Schueler ohne Lernmittel
							if (filter.SchuelerOhneLM)
							{
								prsvm.IsCollapsed = true;
								continue;
							}
							//nur Sch. mit Lernmittel
							if (filter.SchuelerMitLM)
							{
								prsvm.IsCollapsed = false;
								continue;
							}
						}
						else // exists children so has been a person with lm at least
						{
							// nur schueler ohne lernmittel
							if (filter.SchuelerMitLM)
							{
								prsvm.IsCollapsed = true;
								continue;
							}
							if (filter.SchuelerOhneLM)
							{
								prsvm.IsCollapsed = false;
								continue;
							}
						}
						// filter Abgänger
						if (filter.Abgaenger)
						{
							if (typeof(Schueler) == prsvm.objPerson.GetType())
							{
								DateTime dt = ((Schueler)prsvm.objPerson).austrittsdatum;
								if (dt.Year < 2000)
								{
									prsvm.IsCollapsed = true;
									continue;
								}
							}
							else
							{
								prsvm.IsCollapsed = true;
								continue;
							}
						}

						// Geschlechter...
						if (String.IsNullOrEmpty(prsvm.objPerson.Geschlecht) && (filter.OhneGirls || filter.OhneJungs))
						{
							prsvm.IsCollapsed = true;
						}
						else
						{
							// Keine Mädchen
							if (prsvm.objPerson.Geschlecht == "weiblich")
							{
								if (filter.OhneGirls)
								{
									prsvm.IsCollapsed = true;
									continue;
								}
							}
							// Keine Jungs
							if (prsvm.objPerson.Geschlecht == "männlich")
							{
								if (filter.OhneJungs)
								{
									prsvm.IsCollapsed = true;
									continue;
								}
							}
							// Schüler mit ausstehendem Lernmittel
							if (filter.MitMahnproblem)
							{
								// The person stays visible only if some item has a RueckgabeDatum
								// before now. Example: one sold item paid in 2021 and past due is
								// skipped, so without another overdue item the person is hidden.
								bool noErrorYet = true;
								foreach (LernmittelVM lernmvm in prsvm.Children)
								{
									if (lernmvm.Lernmittel.Status == enumLernmittelStatus.verkauft)
									{
										// A paid copy is skipped and the search goes on; a
										// BezahltDatum in the year 1900 counts as not paid.
										DateTime? bezahltDatum = lernmvm.Lernmittel.BezahltDatum;
										if (bezahltDatum.HasValue && bezahltDatum.Value.Year != 1900)
										{
											noErrorYet = true;
											continue;
										}
									}
									if (lernmvm.Lernmittel.RueckgabeDatum < DateTime.Now)
									{
										noErrorYet = false;
										break;
									}
								}
								if (noErrorYet)
								{
									prsvm.IsCollapsed = true;
									continue;
								}

							} // filter Mahnproblem

							// Lernmittel verkauft
							if (filter.ShowLMverkauft)
							{
								bool lmverk = true;
								foreach (LernmittelVM lernmvm in prsvm.Children)
								{
									if (lernmvm.Lernmittel.Status == enumLernmittelStatus.verkauft)
									{
										lmverk = false;
										break;
									}
								}
								if (lmverk)
								{
									prsvm.IsCollapsed = true;
								}
								else
								{
									prsvm.IsCollapsed = false;
								}
							}
							else
							if (filter.ShowLMverkauftNB)
							{
								// Qualifies a sold item whose BezahltDatum year is before 1901,
								// e.g. 1900. A year of exactly 1901 fits neither this rule nor the
								// next, and a sold item without BezahltDatum fits neither.
								bool lmverk = true;
								foreach (LernmittelVM lernmvm in prsvm.Children)
								{
									if (lernmvm.Lernmittel.Status == enumLernmittelStatus.verkauft)
									{
										DateTime? bezahltDatum = lernmvm.Lernmittel.BezahltDatum;
										if (bezahltDatum.HasValue)
										{
											DateTime dt = lernmvm.Lernmittel.BezahltDatum.Value;
											if (dt.Year < 1901)
											{
												lmverk = false;
												break;
											}
										}
									}
								}
								if (lmverk)
								{
									prsvm.IsCollapsed = true;
								}
								else
								{
									prsvm.IsCollapsed = false;
								}
							}
							else
							if (filter.ShowLMverkauftBez)
							{
								bool lmverk = true;
								foreach (LernmittelVM lernmvm in prsvm.Children)
								{
									if (lernmvm.Lernmittel.Status == enumLernmittelStatus.verkauft)
									{
										DateTime? bezahltDatum = lernmvm.Lernmittel.BezahltDatum;
										if (bezahltDatum.HasValue)
										{
											DateTime dt = lernmvm.Lernmittel.BezahltDatum.Value;
											if (dt.Year > 1901)
											{
												lmverk = false;
												break;
											}
										}
									}
								}
								if (lmverk)
								{
									prsvm.IsCollapsed = true;
								}
								else
								{
									prsvm.IsCollapsed = false;
								}
							}

							else
							if (filter.SchuelerMitLMold)
							{
								bool lmverk = true;
								foreach (LernmittelVM lernmvm in prsvm.Children)
								{
									//aussortiert
									//nicht vorhanden 
									if (lernmvm.Lernmittel.Zustand == enumLernmittelZustand.aussortiert ||
										lernmvm.Lernmittel.Zustand == enumLernmittelZustand.nichtvorhanden)
									{
										lmverk = false;
										break;
									}
								}
								if (lmverk)
								{
									prsvm.IsCollapsed = true;
								}
								else
								{
									prsvm.IsCollapsed = false;
								}
							}

							else
							if (filter.Sid_Abschluss && prsvm.objPerson.Status == (int)enumPersonStatus.abschluss)
							{
								prsvm.IsCollapsed = true;
							}
							else
							if (filter.Sid_Aktiv && prsvm.objPerson.Status == (int)enumPersonStatus.aktiv)
							{
								prsvm.IsCollapsed = true;
							}
							else
							if (filter.Sid_Abgnger && prsvm.objPerson.Status == (int)enumPersonStatus.abgaenger)
							{
								prsvm.IsCollapsed = true;
							}
							else
							if (filter.Sid_Beurlaubt && prsvm.objPerson.Status == (int)enumPersonStatus.beurlaubt)
							{
								prsvm.IsCollapsed = true;
							}
							else
							if (filter.Sid_Extern && prsvm.objPerson.Status == (int)enumPersonStatus.@extern)
							{
								prsvm.IsCollapsed = true;
							}
							else
							if (filter.Sid_Neuaufnahme && prsvm.objPerson.Status == (int)enumPersonStatus.neuaufnahme)
							{
								prsvm.IsCollapsed = true;
							}
							else
							if (filter.Sid_Warteliste && prsvm.objPerson.Status == (int)enumPersonStatus.warteliste)
							{
								prsvm.IsCollapsed = true;
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Shows every loaded person node again; IsExpanded and _FilterActive are left as they are.
		/// </summary>
		public void FilterBeenden()
		{
			if (TopNode != null)
			{
				// go threw all Klasas 
				foreach (KlaGrupVM kgvm in TopNode)
				{
					// go threw all persons in all klassen
					foreach (PersonVM prsvm in kgvm.Children)
					{
						prsvm.IsCollapsed = false;
					}
				}
			}
		}

		/// <summary>
		/// Builds a stub person of the type given by personArt, carrying only IdLeihnehmer as Id,
		/// since the person search matches on exact type and Id. A sender that is not an Exemplar
		/// turns into null through as; the property access then throws and the exception is logged.
		/// </summary>
		public void SelectPersonViaExemplarFromOutside(object sender, EventArgs e)
		{
			try
			{
				if (sender != null)
				{
					Exemplar exemptmp = sender as Exemplar;
					if (exemptmp.personArt == PersonArt.Schueler)
					{
						Schueler tmpschul = new Schueler();
						tmpschul.Id = exemptmp.IdLeihnehmer;
						SelectItemFromOutside(tmpschul, e);
					}
					else
					if (exemptmp.personArt == PersonArt.Lehrer)
					{
						Lehrer tmpschul = new Lehrer();
						tmpschul.Id = exemptmp.IdLeihnehmer;
						SelectItemFromOutside(tmpschul, e);
					}
					else
					if (exemptmp.personArt == PersonArt.Praktikant)
					{
						Praktikant tmpschul = new Praktikant();
						tmpschul.Id = exemptmp.IdLeihnehmer;
						SelectItemFromOutside(tmpschul, e);
					}
					else
					{
						log.Error("trvNavigtorvmSelectPersonViaExemplarFromOutside not identificated");
					}
				}
			}
			catch (Exception ex)
			{
				log.Error("#vaadkj458rh", ex);
			}
		}

		/// <summary>
		/// Drops the bool result so the method fits a void (object, EventArgs) handler.
		/// </summary>
		public void SelectItemFromOutsideEVE(object sender, EventArgs e)
		{
			SelectItemFromOutside(sender, e);
		}

		/// <summary>
		/// The sender must be an InvBase, or the cast throws and false is returned. An exact type
		/// of Gruppe, Klasse or MetaKlasse goes to the class search; every other type goes to the
		/// person search.
		/// </summary>
		public bool SelectItemFromOutside(object sender, EventArgs e)
		{
			try
			{
				InvBase item = (InvBase)sender;
				if (TopNode == null) return false;

				if (item != null)
				{
					if (sender.GetType() == typeof(Gruppe) || sender.GetType() == typeof(Klasse) || sender.GetType() == typeof(MetaKlasse))
					{
						return SelectItemFromOutsideCheckKlaGrup((Gruppe)sender);
					}
					else
					{
						return SelectItemFromOutsideCheckPersonen(sender);
					}
				}
				else
				{
					log.Info("Treeview Navigator SelectItemFromOutside item is null#4t98gdjhr");
					return false;
				}
			}
			catch (Exception ex)
			{
				log.Error("#dk843hgdr", ex);
			}
			return false;
		}

		/// <summary>
		/// i follows the loop position, so TopNode[i] is the matching node; only the first node
		/// with equal Bezeichnung is expanded and selected. When none matches, a warning info
		/// message is posted and false is returned.
		/// </summary>
		private bool SelectItemFromOutsideCheckKlaGrup(Gruppe grptmp)
		{
			try
			{
				bool thereIsOne = false;
				int i = 0;
				// search for the Gruppe
				foreach (KlaGrupVM kgvm in TopNode)
				{
					if (kgvm.Bezeichnung == grptmp.Bezeichnung)
					{
						TopNode[i].IsExpanded = true;
						TopNode[i].IsSelected = true;
						thereIsOne = true;
						break;
					}
					i++;
				}
				if (thereIsOne == false)
				{
					Entities.InfoMsg msg = new Entities.InfoMsg("Nav:Klasse oder Gruppe nicht gefunden", enumErrorIcons.Warnung);
					_InfoMsgRepo.SetInfoMessage(msg);
				}
				return thereIsOne;
			}
			catch (Exception ex)
			{
				log.Error("#dfgjdgoh48", ex);
			}
			return false;
		}

		/// <summary>
		/// Walks the classes in order and loads the person nodes of any class that has none yet,
		/// because Children[j] is addressed by the same index j as Personen. j counts every
		/// Personen entry, nulls included. A Schueler or Praktikant is sought in every class except
		/// the one named "Lehrer", with trimmed Ids; a Lehrer only in the "Lehrer" class, with
		/// untrimmed Ids.
		/// </summary>
		private bool SelectItemFromOutsideCheckPersonen(object sender)
        {
            bool thereIsOne = false;
            int i = 0;
            foreach (KlaGrupVM kgvm in TopNode)
            {
                if (kgvm.Children.Count == 0)
                {
                    kgvm.LoadChildren();
                }

                int j = 0;
                if (sender.GetType() == typeof(Schueler) || sender.GetType() == typeof(Praktikant))
                {
                    if (kgvm.KlasseOderGruppe.Bezeichnung != "Lehrer")
                    {
                        foreach (Person prstemp in kgvm.KlasseOderGruppe.Personen)
                        {
                            if (prstemp != null)
                            {
                                if (prstemp.Id.Trim() == ((Person)sender).Id.Trim())
                                {
                                    try
                                    {
                                        TopNode[i].IsExpanded = true;
                                        // If the node list does not line up with Personen and the
                                        // index fails, the global lookup decides the result
                                        // instead.
                                        TopNode[i].Children[j].IsSelected = true;
                                        thereIsOne = true;
                                    }
                                    catch (Exception ex)
                                    {
                                        log.Error("SelectItemFromOutsideCheckPersonen#kkhj13:" + ex);
                                        thereIsOne = SucheNachPersonGlobal(sender);
                                    }
                                    return thereIsOne;
                                }
                            }
                            else
                            {
                                log.Info("trvNavigatorVM Person is null");
                            }
                            j++;
                        }
                    }
                }

                i++;
                // i was already incremented for this node, hence i - 1 below.
                if (sender.GetType() == typeof(Lehrer) && kgvm.KlasseOderGruppe.Bezeichnung == "Lehrer")
                {
                    foreach (Person prstemp in kgvm.KlasseOderGruppe.Personen)
                    {
                        if (prstemp != null)
                        {
                            if (prstemp.Id == ((Person)sender).Id)
                            {
                                try
                                {
                                    TopNode[i - 1].IsExpanded = true;
                                    TopNode[i - 1].Children[j].IsSelected = true;
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    log.Error("SelectItemFromOutsideCheckPersonen#gfd43:" + ex);
                                    SucheNachPersonGlobal(sender);
                                    break;
                                }
                            }
                        }
                        else
                            log.Info("trvNavigatorVM Person is null");

                        j++;
                    }
                    return true;
                }

            }
            // Reached only when no node matched, so the person service is asked directly.
            if (!thereIsOne)
            {
                thereIsOne = SucheNachPersonGlobal(sender);
            }
            return thereIsOne;
        }
		/// <summary>
		/// Asks the person service by Id as Schueler, then Lehrer, then Praktikant; the first hit
		/// posts an info message naming the person and returns true. With no hit a warning with Id
		/// and Bezeichnung is posted and false is returned; a null or empty Id returns false
		/// without a message. Exceptions, including a sender that is not a Person, are shown in a
		/// dialog and logged.
		/// </summary>
		private bool SucheNachPersonGlobal(object sender)
		{
			try
			{
				// wirklich kein Eintrag sonstwo... globale Person suchen
				if (!String.IsNullOrEmpty(((Person)sender).Id))
				{
					Person schu = _personenService.GetPersonById(((Person)sender).Id, PersonArt.Schueler);
					if (schu == null)
					{
						Person lehr = _personenService.GetPersonById(((Person)sender).Id, PersonArt.Lehrer);
						if (lehr == null)
						{
							Person schul = _personenService.GetPersonById(((Person)sender).Id, PersonArt.Praktikant);
							if (schul == null)
							{
								Entities.InfoMsg msg1 = new Entities.InfoMsg("Nav:Leihnehmer wurde nicht gefunden(anderer Jahrgang oder andere Schule)" + ((Person)sender).Id + "-" + ((Person)sender).Bezeichnung, enumErrorIcons.Warnung);
								_InfoMsgRepo.SetInfoMessage(msg1);
								return false;
							}
							else
							{
								Entities.InfoMsg msg1 = new Entities.InfoMsg("Leihnehmer(Praktikant) ist: " + schul.Name + ", " + schul.Vorname + " - Dieser befindet sich in einem anderen Schuljahr oder Schulzweig.", enumErrorIcons.Info);
								_InfoMsgRepo.SetInfoMessage(msg1);
								return true;
							}
						}
						else
						{
							Entities.InfoMsg msg1 = new Entities.InfoMsg("Leihnehmer(Lehrer) ist: " + lehr.Name + ", " + lehr.Vorname + " - Dieser befindet sich in einem anderen Schuljahr oder Schulzweig.", enumErrorIcons.Info);
							_InfoMsgRepo.SetInfoMessage(msg1);
							return true;
						}

					}
					else
					{
						Entities.InfoMsg msg1 = new Entities.InfoMsg("Leihnehmer ist: " + schu.Name + ", " + schu.Vorname + " - Dieser befindet sich in einer anderen Schule/Schuljahr.", enumErrorIcons.Info);
						_InfoMsgRepo.SetInfoMessage(msg1);
						return true;
					}
				}
			}
			catch (Exception excep)
			{
				_dialogService.ShowException(excep, DialogImage.Information);
				log.Error(excep);
			}
			return false;
		}
		/// <summary>
		/// Adds the person to both the model list and the node children, which keeps Personen and
		/// Children index-aligned for the person search. A missing node is logged and a null
		/// TopNode is ignored.
		/// </summary>
		internal void SetNewPraktikant(Schueler prakt)
		{
			try
			{
				if (TopNode != null)
				{
					// search for the Praktikage node
					KlaGrupVM tmpklage = TopNode.Where(s => s.Bezeichnung == InventoryDBLib.helper.hlpNamePraktikantenKnoten).FirstOrDefault();
					if (tmpklage != null)
					{
						PersonVM add_pers = new PersonVM(prakt, tmpklage, _lernmittelService, new ConverterPersonToIcon());
						tmpklage.KlasseOderGruppe.Personen.Add(prakt);
						tmpklage.Children.Add(add_pers);
					}
					else
					{
						log.Error("TopNode.Where(s => s.Bezeichnung == Praktikanten wurde nicht gefunden ");
					}
				}
			}
			catch (Exception excep)
			{
				log.Error("#skf98nyvd", excep);
			}
		}

		/// <summary>
		/// Does not remove the given person: it rebuilds the guest node from InitGaeste and
		/// reinserts it at the old index. If no node has the name, IndexOf gives -1 and the Insert
		/// throws, which is caught and logged, so the node list keeps its length.
		/// </summary>
		internal void DeletePraktikant(Schueler prakt)
		{
			try
			{
				// Falls back to "Gäste" when the helper name is empty.
				string gastBez = helper.hlpNamePraktikantenKnoten;
				if (string.IsNullOrEmpty(gastBez))
				{
					gastBez = "Gäste";
				}
				KlaGrupVM tmpklage = TopNode.Where(s => s.Bezeichnung == gastBez).FirstOrDefault();
				int i1 = TopNode.IndexOf(tmpklage);
				TopNode.Remove(tmpklage);
				MetaKlasse mtkl = _personenService.InitGaeste();
				TopNode.Insert(i1, new KlaGrupVM(mtkl, _lernmittelService, _dataService, _personenService));
			}
			catch (Exception ex)
			{
				log.Error("#preifbnitre",ex);
			}
		}

		internal void SetNewGroupToNavi(MetaKlasse klagrup)
		{
			KlaGrupVM klanew = new KlaGrupVM(klagrup, _lernmittelService, _dataService,_personenService);
			try
			{
				// Inserts at index 1, right after the first node, e.g. [A, B] becomes [A, new, B].
				// An empty list makes Insert throw, which is logged.
				TopNode.Insert(1, klanew);
			}
			catch (Exception ex)
			{
				log.Error("#dnfxk34058dgjo", ex);
			}
		}

		/// <summary>
		/// Only the view node is added; the MetaKlasse Personen list is left as it is. If no node
		/// has the group's Bezeichnung, tmpklage is null and the exception that follows is logged.
		/// </summary>
		internal void SetNewPersonToGroup(MetaKlasse klagrup, Person pers)
		{
			try
			{
				if (klagrup != null)
				{
					// search for the MetaKlasse node
					KlaGrupVM tmpklage = TopNode.Where(s => s.Bezeichnung == klagrup.Bezeichnung).FirstOrDefault();
					PersonVM persvm = new PersonVM(pers, tmpklage, _lernmittelService, new ConverterPersonToIcon());
					tmpklage.Children.Add(persvm);
				}
			}
			catch (Exception ex)
			{
				log.Error("#dfvklghjsu4toeur",ex);
			}
		}

		/// <summary>
		/// Loads the person nodes of each class that has none yet. With a filter active, or with no
		/// tree, it only shows a warning dialog and loads nothing.
		/// </summary>
		private void ReadAllPersons()
		{
			// check if filter is activated before or not 
			if (!_FilterActive)
			{
				if (TopNode != null)
				{
					foreach (KlaGrupVM kgvm in TopNode)
					{
						if (kgvm.Children.Count == 0)
						{
							kgvm.LoadChildren();
						}
					}
				}
				else
				{
					_dialogService.ShowMessage("Keine Personen gefunden!", "Init error", DialogButton.OK, DialogImage.Warning);
				}
			}
			else
			{
				_dialogService.ShowMessage("Filter nicht aktiv", "Benutzerfehler", DialogButton.OK, DialogImage.Warning);
			}
		}

		/// <summary>
		/// With false, it only lifts the filter and returns without reloading. With true, it steps
		/// the progress bar with a running count of 0, 1, 2 and so on, then clears and reloads each
		/// class's person nodes and each person's item nodes.
		/// </summary>
		public void ReadAllPersonsWithLM(bool filterctive)
		{
			double i = 0;
			Commands sbtsCmds = _Container.Resolve<Commands>("SBCommands");

			// get the filter status action
			if (!filterctive)
			{
				FilterBeenden();
				return;
			}

			if (TopNode != null)
			{
				foreach (KlaGrupVM kgvm in TopNode)
				{
					sbtsCmds.ProgressBarMakeOneStep(i);
					kgvm.Children.Clear();
					kgvm.LoadChildren();
					foreach (TreeViewItemVM prsvm in kgvm.Children)
					{
						prsvm.Children.Clear();
						prsvm.LoadChildren();
					}
					i++;
				}
			}
		}

		/// <summary>
		/// Expects a Person as sender and ExemplareListEventArgs as e; other types make the casts
		/// throw, with no catch here. The node to search is chosen by type: Lehrer uses "Lehrer",
		/// Schueler its KlassenKZ, Praktikant "Praktikanten".
		/// </summary>
		public void ReceiveListOfLernmittel(object sender, EventArgs e)
		{

			_aktuellesItem = (Person)sender;
			ExemplareListEventArgs exemplareListEventArgs = (ExemplareListEventArgs)e;

			if (TopNode != null && _aktuellesItem != null)
			{
				string KlassenKZ = "";
				if (_aktuellesItem.GetType() == typeof(Lehrer))
				{
					KlassenKZ = "Lehrer";
				}
				else
				{
					if (_aktuellesItem.GetType() == typeof(Schueler))
					{
						KlassenKZ = ((Schueler)_aktuellesItem).KlassenKZ;
					}
					if (_aktuellesItem.GetType() == typeof(Praktikant))
					{
						KlassenKZ = "Praktikanten";
					}
				}

				KlaGrupVM tmpklage = TopNode.Where(s => s.Bezeichnung == KlassenKZ).FirstOrDefault();
				if (tmpklage != null)
				{
					foreach (PersonVM pers in tmpklage.Children)
					{
						if (pers.objPerson.Id == aktuellesItem.Id)
						{
							// Reloads the person's item nodes only when their count differs from
							// the received list, e.g. 3 nodes against 4 items triggers a reload, 3
							// against 3 does not.
							if (pers.Children.Count == exemplareListEventArgs.ListExemplare.Count)
								return;
							pers.LoadChildren();
							return;
						}
					}
				}
				else
				{
					log.Error("TopNode.Where(s => s.Bezeichnung == Praktikanten wurde nicht gefunden ");
				}
			}
		}

		/// <summary>
		/// Copies the field to every class node; does nothing while TopNode is null.
		/// </summary>
		public void SetAllKlassenFilterAktive()
		{
			if (TopNode != null)
			{
				// go threw all Klasas 
				foreach (KlaGrupVM kgvm in TopNode)
				{
					kgvm.FilterActive = _FilterActive;
				}
			}
		}

		#endregion Methods

		#region Command Area (for the binded events in WPF xaml)

		public RelayCommand TreeViewChangedCommand { get; set; }
		/// <summary>
		/// Dispatches on the exact runtime type of the parameter, so a null parameter throws at
		/// GetType.
		/// </summary>
		public void DoTreeViewChanged(object parameter)
		{
			if (parameter.GetType() == typeof(KlaGrupVM))
			{
				int klacount = 0;
				foreach (KlaGrupVM kli in TopNode)
				{
					if (kli.IsSelected)
					{
						klacount++;
						int i = kli.Children.Where(s => s.IsCollapsed == false).Count();
						// The text names the first selected class node and counts only its persons
						// that are not collapsed.
						statusText = "Klasse : " + kli.Bezeichnung + " : Personen : " + i.ToString();
						break;
					}
				}

				aktuelleKlasse = ((KlaGrupVM)parameter).KlasseOderGruppe;
				// For an empty class, aktuellePerson keeps the person from the previous selection.
				if (aktuelleKlasse.Personen.Count > 0)
				{
					aktuellePerson = aktuelleKlasse.Personen[0];
				}
				aktuellesItem = ((KlaGrupVM)parameter).KlasseOderGruppe;
			}

			if (parameter.GetType() == typeof(PersonVM))
			{
				PersonVM prsvm = (PersonVM)parameter;
				aktuellePerson = prsvm.objPerson;
				aktuellesItem = aktuellePerson;
				// The parent node must be a KlaGrupVM. Unlike the class case, the count here
				// includes collapsed persons.
				KlaGrupVM klavm = (KlaGrupVM)prsvm.Parent;
				aktuelleKlasse = klavm.KlasseOderGruppe;
				statusText = "Klasse : " + klavm.KlasseOderGruppe.Bezeichnung + " : Personen : " + klavm.Children.Count.ToString();
				if (NavigatorNewPersonSelected != null)
				{
					NavigatorNewPersonSelected.Invoke(this, prsvm);
				}
			}

			// An item node only raises the exemplar event; aktuellesItem keeps its earlier value.
			if (parameter.GetType() == typeof(LernmittelVM))
			{
				if (NavigatorNewExemplarSelected != null)
				{
					LernmittelExemplareEventArgs eve1 = new LernmittelExemplareEventArgs();
					LernmittelVM lmvm = parameter as LernmittelVM;
					eve1.aktuellesExemplar = lmvm.Lernmittel;
					NavigatorNewExemplarSelected.Invoke(this, eve1);
				}
			}

			if (NavigatorNewItemSelected != null)
			{
				NavigatorNewItemSelected.Invoke(parameter, aktuellesItem);
			}

		}

		/// <summary>
		/// Refreshes the status text only when aktuellesItem is exactly a Klasse or Gruppe, so a
		/// MetaKlasse leaves it unchanged.
		/// </summary>
		public void DoTreeViewChanged()
		{
			if (aktuellesItem != null)
			{
				if (aktuellesItem.GetType() == typeof(Klasse) || aktuellesItem.GetType() == typeof(Gruppe))
				{
					int klacount = 0;
					foreach (KlaGrupVM kli in TopNode)
					{
						if (kli.IsSelected)
						{
							klacount++;
							int i = kli.Children.Where(s => s.IsCollapsed == false).Count();
							statusText = "Klasse : " + kli.Bezeichnung + " : Personen : " + i.ToString();
							break;
						}
					}
				}
			}

		}
		#endregion Command Area (for the binded events in WPF xaml)

		#region Attribute

		private string _statusText;

		/// <summary>
		/// Notifies bindings on every set, even when the text is unchanged.
		/// </summary>
		public string statusText
		{
			get
			{
				return _statusText;
			}
			set
			{
				_statusText = value;
				RaisePropertyChanged("statusText");
			}
		}

		/// <summary>
		/// Always true, so TreeViewChangedCommand is always enabled.
		/// </summary>
		private bool canDoTreeViewChanged(object parameter)
		{
			return true;
		}

		/// <summary>
		/// Starts as "tvBasis"; changes raise no notification.
		/// </summary>
		public string Ident { get => _ident; set => _ident = value; }
		#endregion Attribute
	}
}
