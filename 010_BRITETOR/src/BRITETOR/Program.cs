using System;

namespace BRITETOR
{
    class Program
    {
        /// <summary>
        /// The file must hold only an integer product number. prodType is always sent as 0 and
        /// userID as empty.
        /// </summary>
        static void Main(string[] args)
        {
            // Every exception is swallowed, so the exit gives no sign of failure. If args is empty
            // or the read fails, the file is left untouched. Once "Error" is written, a bad tag or
            // a failed call leaves "Error" in place.
            try
            {
                //args holds the arguments passed when executed. The first one is the file that contains the tag
                //and that receives the result.
                //In this case the input file and output file are the same (in place update)
                string fileName = args[0];

                //read the file version
                String tag = System.IO.File.ReadAllText(fileName);

                //overwride the file with Error, assuming default will be error.
                System.IO.File.WriteAllText(fileName, "Error");

                // Create the client
                using (GetLatestVersion.ServiceReference1.BRITETORProductVersionsSoapClient client = new GetLatestVersion.ServiceReference1.BRITETORProductVersionsSoapClient("BRITETORProductVersionsSoap"))
                {
                    //Get the latest version
                    string newVersion = client.GetLatestVersionFor(Int32.Parse(tag), 0, "");

                    //replace the file with the latest version.
                    System.IO.File.WriteAllText(fileName, newVersion);
                }

            }
            catch (Exception)
            {
            }


        }
    }
}
