using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface ISoundService
    {
        void PlayErrorSound();
        void PlaySuccessSound();
        void SetOptionen(InventoryBibliothek.OptionenObj opt);
        void CheckSoundFilesExsits();
    }
}
