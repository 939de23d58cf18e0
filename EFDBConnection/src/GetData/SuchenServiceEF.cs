/*
 * Finds copies (BU_Indi rows) whose remarks contain the search term, ignoring case. Each match is
 * mapped and given the book title of its BU_Besta record. The general search always returns an
 * empty list.
 */
using System.Collections.Generic;
using System.Linq;
using InterfacesService;
using InventoryBibliothek;

namespace EFDBConnection.GetData
{
    public class SuchenServiceEF : ISuchenService
    {
        public SuchenServiceEF()
        {
        }
        
        public List<InvBase> GetSearchResults(string searchString)
        {
            return new List<InvBase>();
        }
        public List<InvBase> GetSearchResultsExemplare(string suchstring)
        {
            var rv = new List<InvBase>();
            using (var context = new ModelDBInventory())
            {
                // Lower-casing both the term and the remarks makes the match case-insensitive. A
                // null term throws here.
                string ss = suchstring.ToLower().Trim();
                var exemplare = context.BU_Indi.Where(s =>
                    s.bemerkungen.ToLower().Contains(ss)).ToList();
                
                foreach (var item in exemplare)
                {
                    // First throws if a copy has no BU_Besta row. This runs one extra query per
                    // hit.
                    var bu = context.BU_Besta.Where(s => s.buchid == item.buchid).First();
                    var expl = Mapping.MapExemplar(item);
                    expl.Bezeichnung = bu.buchtitel1;
                    rv.Add(expl);
                }
            }
            return rv;
        }
    }
}
