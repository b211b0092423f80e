/*
 * Decrypts XML elements in place with EncryptedXml, using a TripleDES key registered under the key
 * name the caller supplies. The XDocument overload copies the document into an XmlDocument, runs
 * the XmlDocument overload on it and copies the result back. Any exception during decryption is
 * logged through ErrorLogger and not rethrown, so the returned document alone does not show
 * whether decryption succeeded.
 */
using System;
using System.Xml;
using System.Xml.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using ErrorLibrary;

namespace SqlDocQueries
{
    /// <summary>
    /// Xml decryption
    /// </summary>
    public static class XmlEncryption
    {
        /// <summary>
        /// These 24 bytes match the 192-bit key size set before the key is assigned.
        /// </summary>
        private readonly static byte[] TheKey = { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10,
                            11, 12, 13, 14, 15, 16, 17, 18, 19, 20,
                            21, 22, 23, 24 };
        /// <summary>
        /// Decrypts an xml document.
        /// </summary>
        public static void DecryptXml(XmlDocument document, string keyName)
        {
            TripleDESCryptoServiceProvider provider = new TripleDESCryptoServiceProvider();
            try
            {
                provider.KeySize = 192;
                provider.Key = TheKey;
                EncryptedXml encryptedXml = new EncryptedXml(document);
                // DecryptDocument finds this key only for encrypted elements whose KeyInfo key
                // name equals keyName.
                encryptedXml.AddKeyNameMapping(keyName, provider);
                encryptedXml.DecryptDocument();
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new Exception("Unable to decrypt query file.",ex));
            }
            finally
            {
                // This runs on success and on failure, clearing the provider's key material once
                // decryption ends.
                provider.Clear();
            }
        }

        public static XDocument DecryptXml(XDocument document, string keyName)
        {
            // A null input is returned as null before any conversion is attempted.
            if(document == null)
            {
                return null; 
            }
            XmlDocument doc = document.ToXmlDocument(); 
            DecryptXml(doc,keyName);
            return doc.ToXDocument(); 
        }

        private static XmlDocument ToXmlDocument(this XDocument document)
        {
            if(document == null)
            {
                return null; 
            }
            XmlDocument doc = new XmlDocument();
            using(var xmlReader = document.CreateReader())
            {
                doc.Load(xmlReader);
            }
            return doc;
        }

        private static XDocument ToXDocument(this XmlDocument document)
        {
            if(document == null)
            {
                return null; 
            }
            using(var node = new XmlNodeReader(document))
            {
                // The reader is positioned at the root element before XDocument.Load reads from
                // it.
                node.MoveToContent();
                return XDocument.Load(node);
            }
        }
    }
}
