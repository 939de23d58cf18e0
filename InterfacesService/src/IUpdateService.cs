using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IUpdateService
    {
        bool CheckUpdates();
    }
}
