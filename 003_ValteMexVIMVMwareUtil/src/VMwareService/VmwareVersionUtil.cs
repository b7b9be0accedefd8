/*
 * Works out which VMware API namespace a server offers, and rebuilds objects into Vim25 proxy
 * types. GetSupportedVersions turns an SDK URI into two URLs on the same server. It reads the
 * versions XML first and falls back to the service WSDL only when that read throws. AddVersions
 * and AddVersionsFromWsdlFile each add at most one entry: Vim25 for the namespace urn:vim25 and
 * Vim2 for any other. ConvertToVim25ApiVersion and Convert call each other recursively, handling
 * arrays element by element, enums by member name and other types by same-named public properties.
 */
using ValteMex.Logging;
using ValteMex.VIM.Contract;
using System;
using System.Collections.Generic;
using System.Net;
using System.Reflection;
using System.Text;
using System.Xml;

namespace ValteMex.VIM.VMware.Util.VMwareService
{
    /// <summary>
    /// Helper methods which assist with detection of required Vim API version
    /// </summary>
    public static class VmwareVersionUtil
    {
        private static readonly Log log = new Log();

        /// <summary>
        /// Downloads list of supported API version for server. it is retrieved for HTTP file hosted on that server
        /// </summary>
        /// <remarks>It has one specific issue. URL generated is based on ServiceUri (from SoapClient). When used with proxies it is wrong URL (external, not internal one)</remarks>
        /// <param name="sdkUri">URI of SDK - usually "https://server/sdk"</param>
        /// <exception cref="ArgumentNullException">SdkUri cannot be null</exception>
        /// <returns>List of supported versions, empty when URI is not valid / does not contain SDK</returns>
        public static List<VmwareServiceVersion> GetSupportedVersions(string sdkUri)
        {
            // A null URI throws here, whereas a URI lacking "/sdk" just yields an empty list
            // below.
            if (sdkUri == null)
                throw new ArgumentNullException("sdkUri");

            HttpWebRequest request;
            HttpWebResponse response;

            var result = new List<VmwareServiceVersion>();
            string serviceXmlUri, serviceWsdlUri;

            // '/sdk' must exist. Rest of sdkUri is preserved, only trailing relative path is omited
            int sdkEndIndex = sdkUri.IndexOf("/sdk", StringComparison.InvariantCultureIgnoreCase);

            // The match ignores case and takes the first "/sdk" in the string; without one, no
            // request is made.
            if (sdkEndIndex == -1)
            {
                return result;
            }
            serviceXmlUri = sdkUri.Substring(0, sdkEndIndex + 4) +  "/vimServiceVersions.xml";
            serviceWsdlUri = sdkUri.Substring(0, sdkEndIndex + 4) + "/vimService?wsdl";

            // Cleared by either catch below; it alone decides whether the WSDL fallback runs.
            bool readingVersionSucceed = true; 

            try
            {
                request = CreateWebRequest(serviceXmlUri);
                response = (HttpWebResponse)request.GetResponse();

                using (var reader = new System.IO.StreamReader(response.GetResponseStream(), Encoding.ASCII))
                {
                    string versionXml = reader.ReadToEnd();
                    // Malformed XML throws inside AddVersions and lands in the general catch,
                    // which also triggers the fallback.
                    AddVersions(result, versionXml);
                }
            }
            catch (WebException ex)
            {                
                log.Debug("Unable to retrieve WSDL version XML file", ex);                
                // An error status carries a response that holds its connection until closed.
                if (ex.Response != null)
                    ex.Response.Close();
                readingVersionSucceed = false;
            }
            catch (Exception ex)
            {                
                log.Error("Exception occured when trying to load version XML file", ex);               
                readingVersionSucceed = false;
            }
            

            // The fallback runs only after an exception; a versions file that loads but has no
            // namespace name leaves the list empty and skips the WSDL.
            if( readingVersionSucceed == false )
            {
                try
                {
                    request = CreateWebRequest(serviceWsdlUri);
                    response = (HttpWebResponse)request.GetResponse();

                    using (var reader = new System.IO.StreamReader(response.GetResponseStream(), Encoding.ASCII))
                    {
                        string versionXmlFromWsdl = reader.ReadToEnd();
                        AddVersionsFromWsdlFile(result, versionXmlFromWsdl);
                    }
                }
                catch (Exception ex)
                {                    
                    log.Error("Exception occured when trying to load service WSDL XML file", ex);                    
                    // When the fallback also fails, the method still returns normally with an
                    // empty list, so callers see empty both for "no SDK" and for "unreachable".
                    var webException = ex as WebException;
                    if (webException != null && webException.Response != null)
                        webException.Response.Close();
                }

            }

            return result; 
        }

        /// <summary>
        /// Returns the first direct child whose qualified Name matches exactly (case-sensitive), or
        /// null; it does not search deeper.
        /// </summary>
        private static XmlNode GetChildNode(XmlNode node, string name)
        {
            foreach (XmlNode childNode in node.ChildNodes)
            {
                if (childNode.Name == name)
                {
                    return childNode;
                }
            }
            return null;
        }

        private static void AddVersionsFromWsdlFile(List<VmwareServiceVersion> versions, string fileContent)
        {
                var xmlDocument = new XmlDocument();
                // With no resolver, external DTDs or entities referenced by the downloaded text
                // are not fetched while loading.
                xmlDocument.XmlResolver = null;
                xmlDocument.LoadXml(fileContent);

                // An unprefixed XPath step matches only elements in no namespace, so a WSDL whose
                // root declares a default namespace misses here and is found by walking children
                // by name instead.
                XmlNode vSphere5xNode = xmlDocument.SelectSingleNode("/definitions/import");
                if (vSphere5xNode == null)
                {
                    XmlNode vSphere4xNode = GetChildNode(xmlDocument, "definitions");
                    if (vSphere4xNode != null)
                    {
                        // Only the first import element is examined.
                        vSphere5xNode = GetChildNode(vSphere4xNode, "import");
                    }
                }

                if (vSphere5xNode != null)
                {
                    XmlAttribute vSphereAttribute = vSphere5xNode.Attributes["namespace"];
                    if (vSphereAttribute != null)
                    {
                        // Case is ignored; any other namespace counts as Vim2, while an import
                        // without a namespace attribute adds nothing.
                        if (string.Compare(vSphereAttribute.Value, "urn:vim25", StringComparison.InvariantCultureIgnoreCase) == 0)
                        {
                            versions.Add(VmwareServiceVersion.Vim25);
                        }
                        else
                        {
                            versions.Add(VmwareServiceVersion.Vim2);
                        }
                    }
                }
        }

        private static void AddVersions(List<VmwareServiceVersion> versions, string serviceXmlVersionFileContent)
        {
                var xmlDocument = new XmlDocument();
                xmlDocument.XmlResolver = null;
                xmlDocument.LoadXml(serviceXmlVersionFileContent);

                // Only the first namespace/name element is read, so a file listing several
                // namespaces contributes a single version.
                XmlNode vSphere5xNode = xmlDocument.SelectSingleNode("/namespaces/namespace/name");                
                if (vSphere5xNode != null)
                {
                    //vSphere5xNode.InnerText - <namespace><name>urn:vim25</name>
                    if (string.Compare(vSphere5xNode.InnerText, "urn:vim25", StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
                        versions.Add(VmwareServiceVersion.Vim25);
                    }
                     else{
                         // Any other name, including an empty one, is recorded as Vim2.
                         versions.Add(VmwareServiceVersion.Vim2);
                     }
                }
        }
        

              
        /// <summary>
        /// Builds a plain GET request that requires no mutual authentication; no body is written,
        /// so the content type only labels the request.
        /// </summary>
        private static HttpWebRequest CreateWebRequest(string url)
        {
            var req = (HttpWebRequest)WebRequest.Create(url);
            req.AuthenticationLevel = System.Net.Security.AuthenticationLevel.None;            
            req.ContentType = "text/xml";
            return req;
        }





        /// <summary>
        /// Converts server instance of object using Data contracts to instance using Vim25 Proxy.
        /// </summary>
        /// <remarks>
        /// It uses tagetType to convert objects. Method can handle arrays and enums.
        /// </remarks>        
        /// <param name="value">Object of Data type like Vim25Api.HostSystem or Vim25Api.ClusterComputeResource. Must be same as server service used.</param>
        /// <param name="destinationType">Type of declares expected object</param>
        /// <returns>Object of Vim25 Api type, which can be passed to methods accepting these types. Null reference if conversion cannot be done</returns>        
        public static object ConvertToVim25ApiVersion(object value, Type destinationType)
        {    
            // Arrays are rebuilt with the destination element type and the same length, each
            // element passing through this method again. An element that converts to null stays at
            // the element type's default. A non-array value with an array destination falls
            // through to the warning.
            if (destinationType.IsArray)
            {
                var sourceArray = value as Array;
                if (sourceArray != null && destinationType.HasElementType)
                {
                    Type elementType = destinationType.GetElementType();
                    Array destinationArray = Array.CreateInstance(elementType, sourceArray.Length);

                    for (int i = 0; i < sourceArray.Length; i++)
                    {
                        object sourceArrayElement = sourceArray.GetValue(i);

                        object destinationArrayElement = ConvertToVim25ApiVersion(sourceArrayElement, elementType);

                        if (destinationArrayElement != null)
                        {
                            destinationArray.SetValue(destinationArrayElement, i);
                        }
                    }
                    return destinationArray;
                }
            }
            else if (destinationType.IsEnum)
            {
                // Enums map by member name, not by number: a source member named "green" becomes
                // the destination's "green" if it exists, compared case-sensitively. value must be
                // non-null, since ToString is called on it.
                if (Enum.IsDefined(destinationType, value.ToString()))
                {
                    return Enum.Parse(destinationType, value.ToString());
                }                
            }
            else
            {
                // Every non-array, non-enum destination goes to Convert, so the warning below
                // never covers this branch.
                return Convert(value, destinationType);
            }
            

            log.WarnFormat("Unable to convert data type to Vim25 API version: {0}", destinationType.FullName);

            return null;
        }
    

        /// <summary>
        /// The destination type needs a public parameterless constructor. Each non-null public
        /// instance property of the source is written to the destination property of the same name.
        /// Properties with no counterpart are dropped, and null ones leave the destination default.
        /// </summary>
        private static object Convert(object sourceValue, Type destinationType)
        {
            object destinationValue = Activator.CreateInstance(destinationType);
            Type sourceType = sourceValue.GetType();

            PropertyInfo[] sourceProperties = sourceType.GetProperties(BindingFlags.Instance | BindingFlags.Public);

            foreach (var sourceProperty in sourceProperties)
            {
                object sourcePropertyValue = sourceProperty.GetValue(sourceValue, null);
                if (sourcePropertyValue != null)
                {
                    PropertyInfo destinationProperty = destinationType.GetProperty(sourceProperty.Name);
                    if (destinationProperty != null)
                    {                        
                        // Tests the value's runtime type, so an assignable instance is stored as
                        // the same object, not a copy.
                        if (destinationProperty.PropertyType.IsAssignableFrom(sourcePropertyValue.GetType()))
                        {
                            destinationProperty.SetValue(destinationValue, sourcePropertyValue,null);
                        }                        
                        else {

                            // Mismatched types recurse: a nested object of another proxy type is
                            // rebuilt property by property. A null result leaves the destination
                            // property at its default.
                            object newPropertyValue = ConvertToVim25ApiVersion(sourcePropertyValue, destinationProperty.PropertyType);

                            if (newPropertyValue != null)
                            {
                                destinationProperty.SetValue(destinationValue, newPropertyValue, null);
                            }
                        }
                    }
                }
            }

            return destinationValue;
        }
    }
}
