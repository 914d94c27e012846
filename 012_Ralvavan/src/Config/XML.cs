/*
 * Finds RalvaVanConfig.xml in the folder stored as ClientLocation and returns one element's inner
 * XML. It scans forward to a parent element, then to a child that comes before the parent's end
 * tag.
 */
using System;
namespace Ralvavan.Config
{
	public class XML
	{
		public static string GetValue (string parentNodeName, string childNodeName)
		{
			System.Xml.XmlTextReader myReader = null;
			string XmlValue = "";
			
			try
			{		   
				string clientLocation = Registry.GetValue ("Software\\Ralvavan\\PCSecretary", "ClientLocation");

				// The folder and file name are joined with no separator, so the stored location
				// must already end in one.
				string fileName = clientLocation + @"RalvaVanConfig.xml";			

				myReader = new System.Xml.XmlTextReader (fileName);
				myReader.MoveToContent ();
				
				while (!myReader.Name.Equals (parentNodeName))
				{
					myReader.Read ();

					if (myReader.EOF)
						break;
				}
				
				while (!myReader.Name.Equals (childNodeName) &&
					   (!(myReader.Name.Equals (parentNodeName) &&
							myReader.NodeType == System.Xml.XmlNodeType.EndElement)) &&
					   (!myReader.EOF))
				{
                        myReader.Read();
				}
				
				// A missing file, parent or child, or malformed XML, leaves the result as an empty
				// string.
				if (myReader.Name.Equals (childNodeName))
				{
                        XmlValue = myReader.ReadInnerXml();
				}
			}
			catch (System.Exception ex)
			{
				string errMsg = ex.Message;
			}
			finally
			{
                if (myReader != null) myReader.Close();
			}

			return XmlValue;
        }
	}
}
