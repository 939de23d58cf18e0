/*
 * Handles person, class and school lookups for the inventory application by forwarding them to the
 * IDataService and IPrintService given to the constructor. Lookups cast the data service's results
 * to Lehrer, Schueler or Person, and GetPersonById chooses the lookup from the PersonArt value.
 * School and school-year lists come from the print service and are copied into new lists. A Unity
 * container can be attached afterwards through SetContainer, which only stores it.
 */
using EFEntities;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Entities;
using Unity;


namespace WpfInventory.Common.Services
{
    public class PersonService : IPersonenService
    {
        /// <summary>
        /// log4net logger named after the declaring class.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        IDataService _serviceData;
        IUnityContainer _container;
        IPrintService _servicePrint;
        /// <summary>
        /// The forwarding members rely on both services; a null argument only shows up later, as a
        /// NullReferenceException when such a member is called.
        /// </summary>
        public PersonService(IDataService ids, IPrintService sp)
        {
            _serviceData = ids;
            _servicePrint = sp;
        }

        /// <summary>
        /// Reading always yields null and assignments are discarded, so a callback set here is
        /// never invoked.
        /// </summary>
        public Action<int, int> PushStatusBar { get => null; set { } }

        public void BestandImportToDBBasis(DataTable schimp)
        {
            log.Error("   new NotImplementedException();BestandImportToDBBasis");
        }

        public void BestandImportToDBBasisSK(DataTable schimp)
        {
            log.Error("   new NotImplementedException();BestandImportToDBBasisSK");

        }

        public Klasse GetKlassebyId(string KlassenId)
        {
            log.Error("   new NotImplementedException();GetKlassebyId");
            return null;
        }

        public Klasse GetKlassebyPersonenId(string PersonenId)
        {
            log.Error("   new NotImplementedException();GetKlassebyPersonenId");
            return null;
        }

        public Lehrer GetLehrerById(string Id)
        {
            
              // A null result stays null through the cast, while an object that is not a Lehrer
              // makes the cast throw InvalidCastException.
              return (Lehrer)this._serviceData.GetLehrerById(Id);
        }

        public List<MetaKlasse> GetNavigatorSchuljahr(string Schuljahr)
        {
            log.Error(" GetNavigatorSchuljahr new NotImplementedException();");
            return null;
        }

        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Schule aktuelleSchule, Schuljahr aktuellesSchuljahr, bool lizenzValide, Action progressBarAction, Action<double> setProgressBarMaxValue)
        {

            // Only the school year and the license flag are forwarded; the school and both
            // progress-bar callbacks go unused.
            return this._serviceData.GetNavigatorSchuljahrLazyLoad(aktuellesSchuljahr, lizenzValide);
         
        }

        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            log.Error(" GetNavigatorSchuljahrLazyLoad new NotImplementedException();");
            return null;
        }

        public Person GetPersonByIdoSJahr(string personid, PersonArt personart)
        {
         // The arguments are forwarded unchanged, so nothing here narrows the lookup to a school
         // year beyond what GetPersonById does.
         return this.GetPersonById(personid, personart);
        }

        public Person GetPersonById(string idLeihnehmer, PersonArt personArt)
        {
            // Both pupil kinds go through the same pupil lookup. A PersonArt value without a case
            // gives null rather than an exception.
            switch (personArt)
            {
                case PersonArt.Lehrer:
                    return (Person)this._serviceData.GetLehrerById(idLeihnehmer);
                case PersonArt.Schueler:
                    return (Person)this._serviceData.GetSchuelerById(idLeihnehmer);
                case PersonArt.SchuelerSchuelvereinzelt:
                    return (Person)this._serviceData.GetSchuelerById(idLeihnehmer);
                default:
                    return null;
            }
        }

        public Schueler GetSchuelerById(string Id)
        {
                return (Schueler)this._serviceData.GetSchuelerById(Id);
             
        }

        public Schueler GetSchuelerByIdAusweis(string p)
        {
             return (Schueler)this._serviceData.GetSchuelerByIdAusweis(p);
        }

        public MetaKlasse InitGaeste()
        {
           return this._serviceData.InitGaeste();
        }

        public void InitSchuelerLazyLoad(ref MetaKlasse tmpKL)
        {
            // The argument is passed by ref so the data service can replace the caller's
            // MetaKlasse reference, not only fill it.
            this._serviceData.InitSchuelerLazyLoad( ref tmpKL);
        }

        public List<Schule> InitSchulen()
        {
            // A new list is built so the caller can add or remove entries without changing the
            // sequence the print service returned.
            return new List<Schule>(_servicePrint.InitSchulen());
        }

        public List<Schuljahr> InitSchuljahr(Schule schu)
        {
            // The school argument is not forwarded, so the same year list comes back for every
            // school passed in.
            return new List<Schuljahr>(_servicePrint.InitSchuljahr());
        }

        public void KlasseSchImportToDBBasis(DataTable schimp)
        {
             
        }

        public void LehrerImportToDBBasis(DataTable schimp)
        {
            
        }

        public void LehrerImportToDBBasisSync(DataTable dataTable)
        {
            log.Error(" throw new NotImplementedException();");
        }

        public void SchuelerImportToDBBasis(DataTable schimp)
        {
        }

        public void SchuelerImportToDBBasisASV(DataTable schimp)
        {
           
        }

        public void SchuelerUpdateToDBSync(DataTable schimp)
        {
            
        }

        public void SchuelerUpdateToDBSyncASV(DataTable schimp)
        {
            
        }

        public bool SchuelerUpdateToDBSyncSaxSVS(string filepath, string jahrgang)
        {
            return false;
          
        }

        public bool SchuelerUpdateToDBSyncSaxSVSmini(string filepath)
        {
            return false;
        }

        public void SetContainer(IUnityContainer cont)
        {
            this._container = cont;
        }

        public Person GetLernmittelLostPersonNurImSchuljahr(string personid, PersonArt personart)
        {
            return null;
        }
    }
}
