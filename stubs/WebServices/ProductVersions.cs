// Stand-in for the maker's ProductVersions web service: answers the latest version of a product
// from the versions table ProductVersions.csv beside it (product number, version).
using System;
using System.IO;
using System.Web;
using System.Web.Services;

namespace WebServicesHost
{
    [WebService(Namespace = "http://www.TeldeVan.com/WebServices/ProductVersions", Name = "BRITETORProductVersions")]
    public class ProductVersions : WebService
    {
        [WebMethod]
        public string GetLatestVersionFor(int product, int prodType, string userID)
        {
            foreach (string line in File.ReadAllLines(Path.Combine(HttpRuntime.AppDomainAppPath, "ProductVersions.csv")))
            {
                string[] fields = line.Split(',');
                if (fields.Length == 2 && fields[0].Trim() == product.ToString())
                    return fields[1].Trim();
            }
            throw new ArgumentException("Unknown product " + product);
        }
    }
}
