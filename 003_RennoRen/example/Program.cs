using System;
using System.IO;
using RennoRen;

namespace RennoRenExample
{
    /// <summary>
    /// Calls SVC as a caller would: converts a JSON file to XML or an XML file to JSON, and looks
    /// up a VAT number in VIES when one is given.
    ///   RennoRenExample.exe file.json|file.xml [VAT number]
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: RennoRenExample.exe file.json|file.xml [VAT number]");
                return 2;
            }
            SVC svc = new SVC();
            string text = File.ReadAllText(args[0]).Trim();
            Console.WriteLine(text.StartsWith("<") ? svc.XmlToJson(text) : svc.JsonToXml(text));
            if (args.Length > 1)
            {
                string name, address;
                bool valid = svc.ViesGetVatAddress(args[1], out name, out address);
                Console.WriteLine("VAT " + args[1] + (valid ? " is valid: " + name + ", " + address : " is not valid"));
            }
            return 0;
        }
    }
}
