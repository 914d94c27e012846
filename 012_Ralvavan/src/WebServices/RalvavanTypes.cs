using System;
using System.Data;
using System.Web.Services;
using System.Web.Services.Protocols;

namespace Ralvavan.WebServices
{
    /// <summary>
    /// The database engines of this computer, as the local "Ralvavan WebServices" service lists them
    /// (ElveTia: one row per engine with Engine, Prefix, Connection and Site). The URL is the
    /// Ralvavan_WebServices_Service setting. A table named "error" from the service, or a failed
    /// call, throws.
    /// </summary>
    public class RalvavanTypes
    {
        public webList[] info;

        public class webList
        {
            public string site;
            public string engine;
            public string prefix;
            public string connection;
        }

        public RalvavanTypes()
        {
            Service ws = new Service();
            using (DataSet ds = ws.ElveTia())
            {
                DataTable dt = ds.Tables[0];
                if (dt.TableName.Trim().ToLower() == "error")
                    throw new Exception(dt.Rows.Count > 0 ? dt.Rows[0][0].ToString() : "Ralvavan WebServices error");

                info = new webList[dt.Rows.Count];
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    info[i] = new webList();
                    info[i].engine = dt.Rows[i]["Engine"].ToString();
                    info[i].prefix = dt.Rows[i]["Prefix"].ToString();
                    info[i].connection = dt.Rows[i]["Connection"].ToString();
                    info[i].site = dt.Columns.Contains("Site") ? dt.Rows[i]["Site"].ToString() : "";
                }
            }
        }
    }

    /// <summary>
    /// SOAP client of the local service (namespace http://tempuri.org/, Service.asmx).
    /// </summary>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name = "ServiceSoap", Namespace = "http://tempuri.org/")]
    internal class Service : System.Web.Services.Protocols.SoapHttpClientProtocol
    {
        public Service()
        {
            this.Url = global::Ralvavan.Config.Properties.Settings.Default.Ralvavan_WebServices_Service;
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ElveTia", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataSet ElveTia()
        {
            object[] results = this.Invoke("ElveTia", new object[0]);
            return ((System.Data.DataSet)(results[0]));
        }
    }
}
