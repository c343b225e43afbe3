using System;
namespace StandIn
{
    static class Tools
    {
        static int Main(string[] args) { return 0; }
    }
}
