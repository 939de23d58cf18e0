using System.Collections.Generic;
using InventoryBibliothek;
using Xunit;

namespace InventoryTests
{
    public class InfoMsgRepositoryTests
    {
        // InfoMsg itself holds a WPF picture and does not load under Mono, so only the clear
        // signal (a null message) is followed here.
        [Fact]
        public void ClearingSendsANullMessageToTheSubscriber()
        {
            var repo = new InfoMsgRepository();
            var received = new List<object>();
            repo.newMessageReceived += (s, m) => received.Add(m);

            repo.ClearInfoList();

            Assert.Single(received);
            Assert.Null(received[0]);
        }
    }
}
