/*
 * View model that lists the items the service returns for one class and hands the chosen ones to
 * LernmittelderKlasseVerschenken. The constructor stores the services, takes the class from its
 * InvBase argument, copies its name for display and loads the list. VerschenkenCommand processes
 * items ticked in the list, or, if none is ticked, the rows the code-behind last reported as
 * selected in the grid, then posts the success and failure counts and reloads. A splash window is
 * shown during each load.
 */
using WpfInventory.Common.Infrastructure;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;
using Business;
using System.Linq.Expressions;

namespace WpfInventory.Views
{
   public class AusgemustertKlassenVM : ObservableObject
   {
      private readonly ILernmittelService serviceLM;
      private readonly CommandsVM _commands;
      private readonly IInfoMsgRepository serviceInfo;
      private readonly IImportService serviceImport;

      private SplashView waitview;
      private IList _ListExemplareSelected;
      private ObservableCollection<Lernmittel> alleLernmittel;
      private MetaKlasse klasse;
      private string _Klassenname;

      public AusgemustertKlassenVM(InvBase mk, ILernmittelService serLM, CommandsVM commands, IInfoMsgRepository userviceInfo, IImportService serviceImport)
      {
         serviceInfo = userviceInfo;
         serviceLM = serLM;
         this.serviceImport = serviceImport;

         _commands = commands;

         // A direct cast: an InvBase that is not a MetaKlasse throws InvalidCastException here.
         AktuelleKlasse = (MetaKlasse)mk;
 
         // Must run after AktuelleKlasse is set, since it reads its Bezeichnung; RefreshView then
         // needs the services assigned above.
         MapKlassendaten();
         RefreshView();
      }

      public void ShowSplash()
      {
         waitview = new SplashView();
         waitview.Show();
      }

      private void RefreshView()
      {
         // A missing class or one with an empty name loads nothing and shows no splash.
         if (null == AktuelleKlasse)
            return;

         if (String.IsNullOrEmpty(AktuelleKlasse.Bezeichnung))
            return;

         ShowSplash();
         try
         {

         // The splash is closed at the end, also when this call throws.
         ListLernmittel = new ObservableCollection<Lernmittel>(serviceLM.GetLernmittelderKlasse(AktuelleKlasse));

         // An empty result is not treated as an error: the list is still replaced, and only an
         // info message is posted.
         if (0 == ListLernmittel.Count)
         {
            serviceInfo.SetInfoMessage(new Entities.InfoMsg($"In der Klasse " + AktuelleKlasse.Bezeichnung+ " gibt es keine ausgeliehenen Lernmittel.", enumErrorIcons.Info));
         }
         }
         finally
         {
            waitview.Close();
         }
      }

      public void HilfeRequestCalled()
      {
         _commands.HilfeRequestCalled("AusgemustertKlasse");
      }

      private void MapKlassendaten()
      {
         Klassenname = AktuelleKlasse.Bezeichnung;
      }

      public ICommand VerschenkenCommand
      {
         get { return new RelayCommand(ExecVerschenken, canExecVerschenken); }
      }

      private bool canExecVerschenken(object obj)
      {
         return true;
      }
      /// <summary>
      /// Example: three ticked items whose service calls return 1, 0 and 2 give anzErfolg 2 and
      /// anzFehler 1, and the grid selection is then ignored because a ticked item was found.
      /// </summary>
      private void ExecVerschenken(object obj)
      {
         int anzErfolg = 0;
         int anzFehler = 0;
         int gesamt = 0;

         bool hasSelectedExemplare = false;

         // Called once before any item is processed, even when nothing is selected.
         serviceImport.BestandsdatenSicherung();

         foreach (var item in ListLernmittel ?? new ObservableCollection<Lernmittel>())
         {
            if (item.isSelected == true)
            {
               hasSelectedExemplare = true;

               int erg = serviceLM.LernmittelderKlasseVerschenken(AktuelleKlasse, item.Id);
               gesamt += erg;

               // Any non-zero return counts as success, zero as failure.
               if (erg != 0)
               {
                  anzErfolg++;
               } else
               {
                  anzFehler++;
               }
            }
         }

         // The grid selection is a fallback, used only when no item in the list is ticked.
         if (false == hasSelectedExemplare && null != ListExemplareSelected)
         {
            foreach (Lernmittel listItem in ListExemplareSelected)
            {
               int erg = serviceLM.LernmittelderKlasseVerschenken(AktuelleKlasse, listItem.Id);
               gesamt += erg;

               if (erg != 0)
               {
                  anzErfolg++;
               } else
               {
                  anzFehler++;
               }
            }
         }
         serviceInfo.SetInfoMessage(new Entities.InfoMsg($"{anzErfolg} Lernmittel wurde(n) ausgemustert, bei {anzFehler} ist ein Fehler aufgetreten.", enumErrorIcons.Success));

         // Reloads the list from the service after the batch, which also shows a new splash.
         RefreshView();
      }

      #region IParameterAccept implementation
      public override void AnmeldenAnCommands()
      {
      }

      #endregion

      /// <summary>
      /// Written by the window's code-behind; it raises no change notification.
      /// </summary>
      public IList ListExemplareSelected
      {
         get { return _ListExemplareSelected; }
         set
         {
            _ListExemplareSelected = value;
         }
      }

      public ObservableCollection<Lernmittel> ListLernmittel
      {
         get { return alleLernmittel; }
         set
         {
            alleLernmittel = value;
            base.RaisePropertyChanged("ListLernmittel");
         }
      }

      public MetaKlasse AktuelleKlasse
      {
         get { return klasse; }
         set
         {
            klasse = value;
         }
      }
      public string Klassenname
      {
         get { return _Klassenname; }
         set
         {
            _Klassenname = value;
            RaisePropertyChanged("Klassenname");
         }
      }
   }
}
