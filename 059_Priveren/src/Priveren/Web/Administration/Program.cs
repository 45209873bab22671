/*
 * Console entry point that passes the first two arguments to WebSiteHelper.UpdateWebConfig and
 * prints success, the returned error text, or an exception message.
 */
using System;

namespace Priveren.Web.Administration {
	class Program {
		static void Main(string[] args) {
            try{
                WebSiteHelper helper = new WebSiteHelper();
                string sErr = string.Empty;
                // With fewer than two arguments, args[1] throws, and the catch below prints that
                // message to standard output.
                if (helper.UpdateWebConfig(args[0], args[1], ref sErr)) {
                    Console.WriteLine("Succeeded");
                } else {
                    Console.Error.WriteLine("Failed: " + sErr);
                }
            }catch(Exception ex){
                Console.WriteLine("Error: {0}", ex.Message);
            }
		}
	}
}
