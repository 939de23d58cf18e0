using System;
using System.IO;
using System.Linq;
using ServerEntities;
using Xunit;

namespace InventoryTests
{
    public class ServerEntitiesTests
    {
        [Fact]
        public void FileIsServedInBlocksWithTheWholeFileHash()
        {
            string dir = Path.Combine(Path.GetTempPath(), "fh" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            byte[] data = Enumerable.Range(0, 120000).Select(i => (byte)i).ToArray();
            File.WriteAllBytes(Path.Combine(dir, "log.txt"), data);
            var fh = new FileHandling(dir);
            fh.eveSendMessageToHost += (s, e) => { };

            var first = fh.GetFileContainer("log.txt", 0);
            var last = fh.GetFileContainer("log.txt", 2);

            Assert.Equal(3, first.PaketCounterMax);
            Assert.Equal(50000, first.DataContainer.Length);
            Assert.Equal(20000, last.DataContainer.Length);
            Assert.Equal(data.Skip(100000).ToArray(), last.DataContainer);
            Assert.Equal(first.Hash, last.Hash);
            Assert.Throws<UnauthorizedAccessException>(() => fh.GetFileContainer(".." + Path.DirectorySeparatorChar + "x", 0));
        }
    }
}
