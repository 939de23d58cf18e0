/*
 * Checks how FileHandling serves a file of its folder in fixed blocks. It covers block count,
 * block sizes and contents, and a hash over the whole file. It also covers refusal of a path
 * leading out of the folder and that a second file is read from its own handle.
 */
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

            // 120000 bytes in 50000-byte blocks make 3 blocks: 50000, 50000 and 20000.
            Assert.Equal(3, first.PaketCounterMax);
            Assert.Equal(50000, first.DataContainer.Length);
            Assert.Equal(20000, last.DataContainer.Length);
            // Block 2 starts at 2 × 50000 = 100000.
            Assert.Equal(data.Skip(100000).ToArray(), last.DataContainer);
            Assert.Equal(first.Hash, last.Hash);
            // A name that climbs out of the folder with ".." is refused.
            Assert.Throws<UnauthorizedAccessException>(() => fh.GetFileContainer(".." + Path.DirectorySeparatorChar + "x", 0));
        }

        [Fact]
        public void ASecondFileIsServedFromItsOwnHandle()
        {
            string dir = Path.Combine(Path.GetTempPath(), "fh" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.WriteAllBytes(Path.Combine(dir, "a.txt"), Enumerable.Repeat((byte)'a', 120000).ToArray());
            File.WriteAllBytes(Path.Combine(dir, "b.txt"), Enumerable.Repeat((byte)'b', 70000).ToArray());
            var fh = new FileHandling(dir);
            fh.eveSendMessageToHost += (s, e) => { };

            // a.txt is read first, so any 'a' bytes in b's block would show a reused handle.
            fh.GetFileContainer("a.txt", 0);
            var b = fh.GetFileContainer("b.txt", 0);

            // 70000 bytes make 2 blocks, and the first is all 'b'.
            Assert.Equal(2, b.PaketCounterMax);
            Assert.Equal(Enumerable.Repeat((byte)'b', 50000).ToArray(), b.DataContainer);
        }
    }
}
