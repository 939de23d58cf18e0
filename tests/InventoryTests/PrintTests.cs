/*
 * Checks that every static resource property of the two designer resource classes returns a value,
 * so no picture they read is missing.
 */
using System.Linq;
using System.Reflection;
using Xunit;

namespace InventoryTests
{
    public class PrintResourceTests
    {
        /// <summary>The print-list and message icons: every picture the two designer classes read is shipped.</summary>
        [Fact]
        public void EveryPictureTheDesignerClassesReadIsShipped()
        {
            // Non-public properties are found by reflection too; ResourceManager and Culture are
            // skipped because they hold no picture.
            foreach (var type in new[] { typeof(EFDBConnection.GetData.DokumentenServiceEF).Assembly.GetType("EFDBConnection.Resource1"), typeof(WpfInventory.Common.Properties.Resources) })
                foreach (var p in type.GetProperties(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).Where(p => p.Name != "ResourceManager" && p.Name != "Culture"))
                    Assert.True(p.GetValue(null) != null, type.Name + "." + p.Name);
        }
    }
}
