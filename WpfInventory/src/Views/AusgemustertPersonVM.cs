/*
 * View model that lists the copies held by one person and hands the chosen ones to
 * LernmittelderPersonVerschenken. The constructor takes the person from its InvBase argument,
 * copies its name for display and loads the list under a splash window. AusmusternCommand
 * processes copies ticked in the list, or the grid rows reported by the code-behind when none is
 * ticked. It then posts a message with the success and failure counts and reloads.
 */
using Business;
using WpfInventory.Common.Infrastructure;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;

namespace WpfInventory.Views
{
   public class AusgemustertPersonVM : ObservableObject
   {
      private readonly ILernmittelService serviceLM;
      private readonly CommandsVM _commands;
      private readonly IInfoMsgRepository serviceInfo;
      private readonly IImportService serviceImport;

      private SplashView waitview;
      private IList _ListExemplareSelected;
      private ObservableCollection<Exemplar> alleLernmittel;
      private Person aktuellePerson;
      private string personenname;

      public AusgemustertPersonVM(InvBase mk, ILernmittelService serLM, CommandsVM commands, IInfoMsgRepository userviceInfo, IImportService serviceImport)
      {
         serviceInfo = userviceInfo;
         serviceLM = serLM;

         _commands = commands;

         // A direct cast: an InvBase that is not a Person throws InvalidCastException.
         AktuellePerson = (Person)mk;
         MapKlassendaten();

         RefreshView();

         // Assigned after RefreshView, which does not read it; ExecAusmustern is its first reader.
         this.serviceImport = serviceImport;
      }

      #region IParameterAccept implementation
      public override void AnmeldenAnCommands()
      {
      }

      #endregion

      private void MapKlassendaten()
      {
         Personenname = AktuellePerson.Bezeichnung;
      }

      private void RefreshView()
      {
         // No person or an empty Id means nothing is loaded and no splash is shown.
         if (null == aktuellePerson)
            return;

         if (string.IsNullOrEmpty(aktuellePerson.Id))
            return;

         ShowSplash();

         // Copies are looked up by the person's Id together with its personArt.
         List<Exemplar> list = serviceLM.GetExemplarePerson(AktuellePerson.Id, AktuellePerson.personArt);

         // The info message is posted before the list is replaced; an empty result still replaces
         // the shown list.
         if (0 == list.Count)
         {
            serviceInfo.SetInfoMessage(new Entities.InfoMsg($"{AktuellePerson.Bezeichnung} hat keine Lernmittel ausgeliehen.", enumErrorIcons.Info));
         }

         ListLernmittel = new ObservableCollection<Exemplar>(list);

         waitview.Close();
      }

      public ICommand AusmusternCommand
      {
         get { return new RelayCommand(ExecAusmustern, canExecAusmustern); }
      }

      private bool canExecAusmustern(object obj)
      {
         return true;
      }

      /// <summary>
      /// Example: two ticked copies whose calls return 1 and 0 give anzErfolg 1 and anzFehler 1;
      /// grid rows are then not processed.
      /// </summary>
      private void ExecAusmustern(object obj)
      {
         int anzErfolg = 0;
         int anzFehler = 0;
         int gesamt = 0;

         // Runs once before any copy is processed, even when nothing is selected.
         serviceImport.BestandsdatenSicherung();

         bool hasSelectedExemplare = false;

         foreach (var item in ListLernmittel)
         {
            if (item.isSelected == true)
            {
               hasSelectedExemplare = true;

               // Copies are identified by IdExemplar; any non-zero result counts as success.
               int erg = serviceLM.LernmittelderPersonVerschenken(AktuellePerson, item.IdExemplar);
               gesamt += erg;

               if (erg != 0)
               {
                  anzErfolg++;
               }
               else
               {
                  anzFehler++;
               }
            }
         }

         // Grid rows are only a fallback, used when no copy in the list is ticked.
         if (false ==hasSelectedExemplare && null != ListExemplareSelected)
         {
            foreach (Exemplar listItem in ListExemplareSelected)
            {
               int erg = serviceLM.LernmittelderPersonVerschenken(AktuellePerson, listItem.IdExemplar);
               gesamt += erg;

               if (erg != 0)
               {
                  anzErfolg++;
               }
               else
               {
                  anzFehler++;
               }
            }
         }
         serviceInfo.SetInfoMessage(new Entities.InfoMsg($"{anzErfolg} Lernmittel wurde(n) ausgemustert, bei {anzFehler} ist ein Fehler aufgetreten.", enumErrorIcons.Success));
   
         // Reloads the list and shows a new splash, so the view shows the service's state after
         // the batch.
         RefreshView();
      }

      public void ShowSplash()
      {
         waitview = new SplashView();
         waitview.Show();
      }

      public void HilfeRequestCalled(string cmd)
      {
         _commands.HilfeRequestCalled("AusgemustertPerson");
      }

      public IList ListExemplareSelected
      {
         get { return _ListExemplareSelected; }
         set
         {
            _ListExemplareSelected = value;
         }
      }

      public ObservableCollection<Exemplar> ListLernmittel
      {
         get { return alleLernmittel; }
         set
         {
            alleLernmittel = value;
            base.RaisePropertyChanged("ListLernmittel");
         }
      }

      /// <summary>
      /// Raises PropertyChanged so bindings to the person update.
      /// </summary>
      public Person AktuellePerson
      {
         get { return aktuellePerson; }
         set
         {
            aktuellePerson = value;
            RaisePropertyChanged("AktuellePerson");
         }
      }

      public string Personenname
      {
         get { return personenname; }
         set
         {
            personenname = value;
            RaisePropertyChanged("Personenname");
         }
      }

   }
}
