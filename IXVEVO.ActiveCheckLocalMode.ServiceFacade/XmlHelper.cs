/*
 * Reads and writes the text of one property element beneath the first element with a given class
 * name in an XML file. GetValue returns an empty string when the file, class or property is
 * missing but lets load errors propagate; SetValue updates or creates the property and saves the
 * file, logging every failure instead.
 */
using System;
using System.IO;
using System.Xml;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    public class XmlHelper
    {
        /// <summary>
        /// GetValue
        /// </summary>
        public static string GetValue(string xmlFile, string className, string propertyName)
        {
            string propertyValue = string.Empty;
            if (File.Exists(xmlFile))
            {
                XmlDocument xmlDocument = new XmlDocument();
                // Without a resolver, external DTDs and entities are not fetched while loading.
                xmlDocument.XmlResolver = null;
                xmlDocument.Load(xmlFile);
                propertyValue = GetProperty(xmlDocument, className, propertyName);
            }
            return propertyValue;
        }

        /// <summary>
        /// SetValue
        /// </summary>
        public static void SetValue(string xmlFile, string className, string propertyName, string newValue)
        {
            // Every failure, including a missing file, a missing class element or a save error, is
            // logged and not thrown.
            try
            {
                XmlDocument xmlDocument = new XmlDocument();
            xmlDocument.XmlResolver = null;
            xmlDocument.Load(xmlFile);
            // The // query takes the first element with this name anywhere in the document.
            XmlNode xmlNode = xmlDocument.SelectSingleNode("//" + className);
            XmlNode xmlPropertyNode = xmlNode.SelectSingleNode(propertyName);
            if (xmlPropertyNode != null)
            {
                xmlPropertyNode.InnerText = newValue;
            }
            else
            {
                // A missing property is created as a new last child of the class element.
                XmlElement xmlPropertyElement = xmlDocument.CreateElement(propertyName);
                xmlPropertyElement.InnerText = newValue;
                xmlNode.AppendChild(xmlPropertyElement);
                }
                xmlDocument.Save(xmlFile);
            }
            catch (Exception e)
            {
                LogUtil.LogMsg("[    Error] XmlHelper.SetValue - failed to set " + className + "/" + propertyName + " in " + xmlFile + ", reason is " + e.Message);
            }
        }

        /// <summary>
        /// GetProperty
        /// </summary>
        private static string GetProperty(XmlDocument xmlDocument, string className, string propertyName)
        {
            string propertyValue = string.Empty;
            XmlNode xmlNode = xmlDocument.SelectSingleNode("//" + className);
            // A missing class element yields an empty string instead of throwing; InnerText joins
            // the text of all descendants.
            XmlNode xmlPropertyNode = xmlNode == null ? null : xmlNode.SelectSingleNode(propertyName);
            if (xmlPropertyNode != null)
            {
                propertyValue = xmlPropertyNode.InnerText;
            }
            return propertyValue;
        }
    }
}
