using CModule.Classes;
using CModule.Classes.Moduli;
using CModule.Devices;
using ToolKit;

namespace CModule.Classes.Moduli
{
    public static partial class Data
    {
        
    }
}
