/*
 * Runs one AseConnection.Register call with a DLL file name, ignoring its arguments.
 */
using Sybase.Data.AseClient;

namespace AdoNetRegistrar
{
    class Program
    {
        static void Main(string[] args)
        {
            AseConnection.Register("sybdrvado20.dll");
        }
    }
}
