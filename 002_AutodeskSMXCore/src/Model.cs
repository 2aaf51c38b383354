/*
 * Wraps a single SMXModel and handles its persistence, copying and merging. Loading sends text
 * through ReadSmxFromXml, which reads the schema version, validates against the matching embedded
 * XSD, deserializes into that version's type and converts the result to the latest version. Saving
 * goes through WriteSmxToXml, which converts down if asked, strips xsi:type attributes, optionally
 * rounds doubles and serializes; encrypted files add Deflate compression inside a Rijndael CBC
 * stream keyed from a pass phrase. Clone reuses the same write-then-read round trip. The merge
 * methods copy attributes, code labels and whole bars or panels from another Model into this one,
 * remapping node, section and material ids, and the selection methods keep a space-separated id
 * list in a model-level attribute.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml;
using Autodesk.SMX.Core.Schema;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Collections.ObjectModel;
using System.Security.Cryptography;
using System.IO.Compression;

namespace Autodesk.SMX.Core
{
    public class Model
    {
        /// <summary>
        /// The wrapped model; each constructor calls InitCollectionsObservers on it before it is
        /// exposed, and the save, merge and selection methods read or change it in place.
        /// </summary>
        SMXModel _smx;
        /// <summary>
        /// Returns the wrapped model itself, so changes made through it are exactly what SaveAs,
        /// ExportToXmlString and Clone write out.
        /// </summary>
        public SMXModel Data
        {
            get { return _smx; }
        }

        /// <summary>
        /// Wraps an already deserialized model; ImportFromXmlString and Clone use it so loaded data
        /// gets the same collection-observer setup as a new model.
        /// </summary>
        private Model(SMXModel smx)
        {
            _smx = smx;
            _smx.InitCollectionsObservers();
        }

        /// <summary>
        /// Starts from an empty SMXModel.
        /// </summary>
        public Model()
        {
            _smx = new SMXModel();
            _smx.InitCollectionsObservers();
        }

        /// <summary>
        /// Reads the whole file as text and parses it through ImportFromXmlString, so plain files
        /// get the same version detection, schema validation and upgrade as an XML string; bad
        /// input surfaces as an exception, never as null.
        /// </summary>
        public static Model Load(string smxFileName)
        {
            using (FileStream fs = File.OpenRead(smxFileName))
            using (StreamReader reader = new StreamReader(fs))
            {
                return ImportFromXmlString(reader.ReadToEnd());
            }
        }

        /// <summary>
        /// Fixed cipher inputs shared by LoadEncrypted and SaveAsEncrypted; both sides must derive
        /// the same key and vector, or saved files cannot be read back.
        /// </summary>
        const string _encryptionInitVector = "INIT_VECTOR_HERE";
        /// <summary>
        /// Key size in bits; divided by 8 it gives the 32 key bytes requested from the key
        /// derivation.
        /// </summary>
        const int _encryptionKeySize = 256;
        /// <summary>
        /// Iteration count of the PBKDF2 derivation; changing it yields a different key, so files
        /// encrypted earlier could no longer be decrypted.
        /// </summary>
        const int _encryptionPasswordIterations = 1000;
        const string _encryptionSaltValue = "SALT_PLACEHOLDER";

        /// <summary>
        /// Undoes SaveAsEncrypted in reverse order: the file bytes are decrypted, then inflated,
        /// then decoded as text and handed to ImportFromXmlString. The key comes from PBKDF2 over
        /// the UTF-8 pass phrase and the fixed salt, so only the pass phrase used when saving
        /// reproduces it.
        /// </summary>
        public static Model LoadEncrypted(string encryptedSmxFileName, string passPhrase)
        {
            byte[] initVectorBytes = Encoding.UTF8.GetBytes(_encryptionInitVector);
            byte[] passwordBytes = Encoding.UTF8.GetBytes(passPhrase);
            byte[] saltValueBytes = Encoding.UTF8.GetBytes(_encryptionSaltValue);

            // The same pass phrase, salt and iteration count always give the same 32 bytes, which
            // is what lets the saved file be decrypted.
            Rfc2898DeriveBytes password = new Rfc2898DeriveBytes(passwordBytes, saltValueBytes, _encryptionPasswordIterations);
            byte[] keyBytes = password.GetBytes(_encryptionKeySize / 8);
            RijndaelManaged symmetricKey = new RijndaelManaged();
            // CBC with the fixed vector must match the encryptor settings in SaveAsEncrypted.
            symmetricKey.Mode = CipherMode.CBC;

            using (ICryptoTransform decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes))
            {
              // Layers stack from the file outward: decryption first, then Deflate decompression,
              // then text decoding, mirroring the write order in SaveAsEncrypted.
              using (FileStream fs = File.OpenRead(encryptedSmxFileName))
              using (CryptoStream cryptoStream = new CryptoStream(fs, decryptor, CryptoStreamMode.Read))
              using (DeflateStream décompressionStream = new DeflateStream(cryptoStream, CompressionMode.Decompress))
              using (StreamReader reader = new StreamReader(décompressionStream))
              {
                return ImportFromXmlString(reader.ReadToEnd());
              }
            }
        }

        /// <summary>
        /// Opens the embedded XSD for a schema version as a fresh reader on each call; the resource
        /// name is built from Major and Minor, so a version with Major M and Minor N needs a
        /// resource ending in SMXSchemaM.N.xsd. If no such resource exists the stream is null and
        /// XmlReader.Create throws.
        /// </summary>
        static XmlReader GetSchemaDocument (SMXVersion version)
        {
            var names = Assembly.GetExecutingAssembly().GetManifestResourceNames();

            return XmlReader.Create(
                         Assembly.GetExecutingAssembly().GetManifestResourceStream
                             (String.Format("Autodesk.SMX.Core.Schemas.SMXSchema{0}.{1}.xsd", version.Major, version.Minor))
                     );
        }

        static string GetSchemaTargetNamespace(SMXVersion version)
        {
            using (XmlReader reader = GetSchemaDocument(version))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(reader);
                var navigator = doc.CreateNavigator();
                var expression = navigator.Compile("xs:schema/@targetNamespace");
                var namespaceManager = new XmlNamespaceManager(navigator.NameTable);
                namespaceManager.AddNamespace("xs", "http://www.w3.org/2001/XMLSchema");
                expression.SetContext(namespaceManager);
                var iterator = navigator.Select(expression);
                // Only the first match matters, since the root element can carry the attribute at
                // most once.
                if (iterator.MoveNext()) return iterator.Current.Value;
                throw new InvalidDataException("Can't read targetNamespace from xsd");
            }
        }

        /// <summary>
        /// Parses XML text in two passes over the same string: the first only reads the SMX
        /// version, the second deserializes with schema validation. The root object is created for
        /// the detected version so older files deserialize into their own types; only the latest
        /// version is cleaned by PurgeEmptyAttribs, and older ones are converted before return, so
        /// callers always get a current-version SMXModel.
        /// </summary>
        private static SMXModel ReadSmxFromXml(string xml)
        {
            SMXVersion version;
            using (var stringReader = new StringReader(xml))
            {
                version = SMXVersion.GetSmxVersion(stringReader);
            }

            // Only the runtime type of this instance is used, to build the serializer, before it
            // is replaced by the deserialized object.
            object smxObject = SMXVersioning.CreateSmxObjectForVersion(version);
            
            XmlSerializer serializer = new XmlSerializer(smxObject.GetType());
            XmlReaderSettings settings = new XmlReaderSettings();
            // The schema is opened twice, once for its target namespace and once to register it,
            // because each GetSchemaDocument call returns a new forward-only reader.
            string schemaTargetNamespace = GetSchemaTargetNamespace(version);
            settings.Schemas.Add(schemaTargetNamespace, GetSchemaDocument(version));
            // With schema validation on, content that breaks the XSD makes Deserialize fail
            // instead of producing a partial model.
            settings.ValidationType = ValidationType.Schema;
            // Character checking is off here and in WriteSmxToXml, so text the writer emits
            // without checks can be read back by this reader.
            settings.CheckCharacters = false;
            using (var stringReader = new StringReader(xml))
            using (XmlReader xmlReader = XmlReader.Create(stringReader, settings))
            {
                try {
                    smxObject = serializer.Deserialize(xmlReader);
                    if (version == SMXVersion.LatestVersion) {
                        smxObject = PurgeEmptyAttribs(smxObject);
                    }
                }
                catch (InvalidOperationException ex)
                {
                    if (ex.InnerException is XmlSchemaValidationException)
                    {
                        throw ex.InnerException;
                    }
                    else
                    {
                        throw ex;
                    }
                }
            }
            // Older versions are lifted to the latest one only here, after they were validated
            // against their own schema.
            if (version == SMXVersion.LatestVersion)
            {
                return (SMXModel)smxObject;
            }
            else
            {
                return (SMXModel)SMXVersioning.SmxConvertToVersion(smxObject, SMXVersion.LatestVersion);
            }
        }

        /// <summary>
        /// Replaces empty curve tessellations of area support contours with null.
        /// </summary>
        static object PurgeEmptyAttribs(object smx)
        {
            // Objects that are not an SMXModel come back untouched. The walk expects each area
            // support to have a contour and each curve a tessellation list, and it changes the
            // deserialized objects in place.
            SMXModel model = smx as SMXModel;
            if (model == null) return smx;

            foreach (AreaSupport areaSupport in model.AreaSupports)
            {
                foreach (Curve curve in areaSupport.Contour.Curves)
                {
                    if (curve.Tessellation.Count == 0)
                    {
                        curve.Tessellation = null;
                    }
                }
            }
            return model;
        }

        /// <summary>
        /// Serializes a model as the requested schema version to a text writer. For the latest
        /// version the live model itself is serialized, so the xsi:type purge and rounding below
        /// change the caller's objects; other versions go through SmxConvertToVersion first. The
        /// encrypted flag only controls rounding: 0 rounds every reachable double with
        /// Geometry.RoundToEps, any other value leaves them as they are.
        /// </summary>
        private static void WriteSmxToXml(SMXModel smxCurrentVersion, TextWriter textWriter, SMXVersion version, bool simpleMode, short encrypted)
        {
            object smx;
            if (version == SMXVersion.LatestVersion)
            {
                smx = smxCurrentVersion;
            }
            else
            {
                smx = SMXVersioning.SmxConvertToVersion(smxCurrentVersion, version);
            }

            // Runs on every write path, encrypted or not, before the serializer sees the object
            // graph.
            PurgeXsiTypeFromAnyAttribute(smx);

            // round to get unique values and comparable output ( important for xsd validation tests)
            if (encrypted == 0) RoundSMXDoubles2Eps(smx);

            // Indented output with character checks off, matching the reader setting in
            // ReadSmxFromXml.
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.CheckCharacters = false;

            XmlSerializer serializer = new XmlSerializer(smx.GetType());

            // The SmxEmptyNodesCleaner scope spans the whole serialization and is disposed only
            // after the XmlWriter has been disposed and flushed, since using blocks unwind in
            // reverse order.
            using (new SmxEmptyNodesCleaner(smx))
            using (XmlWriter xmlWriter = XmlWriter.Create(textWriter, settings))
            {
                // Simple mode passes a namespace table holding only an empty prefix mapping, which
                // stops XmlSerializer from adding its default xsi and xsd namespace declarations
                // to the root element.
                if (simpleMode)
                {
                    XmlSerializerNamespaces simpleNamespaces = new XmlSerializerNamespaces();
                    simpleNamespaces.Add("", "");
                    serializer.Serialize(xmlWriter, smx, simpleNamespaces);
                }
                else
                {
                    serializer.Serialize(xmlWriter, smx);
                }
            }
        }

        /// <summary>
        /// Overload without simple mode; its default encrypted value of 1 means no rounding, which
        /// SaveAsEncrypted and Clone rely on.
        /// </summary>
        private static void WriteSmxToXml(SMXModel smxCurrentVersion, TextWriter textWriter, SMXVersion version, short encrypted = 1)
        {
            WriteSmxToXml(smxCurrentVersion, textWriter, version, false, encrypted);
        }

        /// <summary>
        /// Runs the full read path on the file and discards the model; it returns true when parsing
        /// and validation succeed and otherwise lets the exception propagate, so it never returns
        /// false.
        /// </summary>
        public static bool ValidateSmxFileFormat(string smxFileName)
        {
            using (FileStream fs = File.OpenRead(smxFileName))
            using (StreamReader reader = new StreamReader(fs))
            {

                    ReadSmxFromXml(reader.ReadToEnd());
                return true;
            }
        }

        // throws XmlSchemaValidationException, InvalidOperationException
        public static Model ImportFromXmlString(string xml)
        {
            // Accepts any supported schema version; the wrapped result always holds the latest
            // version.
            return new Model(ReadSmxFromXml(xml));
        }
        
        // throws InvalidOperationException
        public string ExportToXmlString(bool simpleMode)
        {

            using (StringWriter textWriter = new StringWriter())
            {
                WriteSmxToXml(Data, textWriter, SMXVersion.LatestVersion, simpleMode, 1);
                return textWriter.ToString();
            }
        }

        /// <summary>
        /// Exports with the serializer's full namespace declarations.
        /// </summary>
        public string ExportToXmlString()
        {
            return ExportToXmlString(false);
        }

        /// <summary>
        /// Walks the object graph by reflection over the fields GetFields returns and removes each
        /// attribute named xsi:type from every ObservableCollection&lt;XmlAttribute&gt; it meets.
        /// It descends only through enumerable fields, searching each item recursively; a field
        /// holding a single nested object is not visited.
        /// </summary>
        private static void PurgeXsiTypeFromAnyAttribute(object obj)
        {
            // remove xsi:type nodes from any attribute lists as they can cause trouble with serialization
            foreach (FieldInfo subField in GetFields(obj.GetType()))
            {
                object subObject = subField.GetValue(obj);
                if (subObject == null) continue;

                if (subObject is ObservableCollection<XmlAttribute>)
                {
                    ObservableCollection<XmlAttribute> anyAttr = (ObservableCollection<XmlAttribute>)subObject;
                    // ToList takes a snapshot of the matches first, because removing from the
                    // collection while enumerating it would throw.
                    foreach (XmlAttribute attr in anyAttr.Where(a => a.Name == "xsi:type").ToList())
                    {
                        anyAttr.Remove(attr);
                    }
                }
                else if (subObject is IEnumerable)
                {
                    foreach (var subObjectElement in (IEnumerable)subObject)
                    {
                        PurgeXsiTypeFromAnyAttribute(subObjectElement);
                    }
                }
            }
        }

        /// <summary>
        /// Same reflective walk as the xsi:type purge, but every non-null double field it reaches
        /// is rounded with Geometry.RoundToEps and written back into the field. Doubles in a nested
        /// single object are reached only when that object is an item of an enumerable field.
        /// Rounding happens in place, so the live model keeps the rounded values after SaveAs.
        /// </summary>
        private static void RoundSMXDoubles2Eps(object obj)
        {
            // make all double values rounded to eps precision
            foreach (FieldInfo fieldInfo in GetFields(obj.GetType()))
            {
                object fieldObject = fieldInfo.GetValue(obj);
                if (fieldObject == null) continue;

                if (fieldObject is double)
                {
                    double number;
                    // The boxed value is turned back into a number through ToString and TryParse;
                    // the field is overwritten only when that text parses.
                    if (Double.TryParse(fieldObject.ToString(), out number)) fieldInfo.SetValue(obj, Geometry.RoundToEps(number));
                }
                else if (fieldObject is IEnumerable)
                {
                    foreach (var subObjectElement in (IEnumerable)fieldObject)
                    {
                        RoundSMXDoubles2Eps(subObjectElement);
                    }
                }
            }
        }

        /// <summary>
        /// Looks up a non-public instance field by name and, if the type does not declare it, keeps
        /// climbing base classes while they belong to this assembly; null means no such class has
        /// it. Public fields are never found.
        /// </summary>
        internal static FieldInfo GetField(Type type, string name)
        {
            BindingFlags bindingFlags = BindingFlags.Instance | BindingFlags.NonPublic;
            FieldInfo field = type.GetField(name, bindingFlags);
            if (field == null && type.BaseType != null && type.BaseType.Assembly == System.Reflection.Assembly.GetExecutingAssembly())
            {
                // if not in type derived field, try to find it in base class
                field = GetField(type.BaseType, name);
            }

            return field;
        }

        /// <summary>
        /// Collects the non-public instance fields of a type plus those of each base class in this
        /// assembly, then drops any marked XmlIgnore. The base walk stops at the first base from
        /// another assembly, so framework base types add no fields.
        /// </summary>
        internal static IEnumerable<FieldInfo> GetFields(Type type)
        {
            BindingFlags bindingFlags = BindingFlags.Instance | BindingFlags.NonPublic;
            List<FieldInfo> fields = new List<FieldInfo>(type.GetFields(bindingFlags));
            if (type.BaseType != null && type.BaseType.Assembly == System.Reflection.Assembly.GetExecutingAssembly())
            {
                // collec fields from whole hierarchy
                fields.AddRange(GetFields(type.BaseType));
            }
            // don't take into account fields with XmlIgnore attribute
            return fields.Where(f => f.GetCustomAttributes(typeof(XmlIgnoreAttribute), true).Count() == 0);
        }

        /// <summary>
        /// Finds public instance properties only; returns null when none has the name.
        /// </summary>
        internal static PropertyInfo GetProperty(Type type, string name)
        {
            BindingFlags bindingFlags = BindingFlags.Instance | BindingFlags.Public;
            return type.GetProperty(name, bindingFlags);
        }

        /// <summary>
        /// Obtains properties with out XmlIgnoreAttribute from given type.
        /// </summary>
        internal static IEnumerable<PropertyInfo> GetXmlProperties(Type type)
        {
            // Public instance properties only, inherited ones included, since GetProperties is
            // called without DeclaredOnly.
            BindingFlags bindingFlags = BindingFlags.Instance | BindingFlags.Public;
            var props = new List<PropertyInfo>(type.GetProperties(bindingFlags));
            return props.Where(f => f.GetCustomAttributes(typeof(XmlIgnoreAttribute), true).Count() == 0);
        }

        /// <summary>
        /// Saves the model as a non-encrypted file.
        /// </summary>
        public void SaveAs(string smxFile, SMXVersion version)
        {
            // FileMode.Create truncates an existing file. Passing 0 as the encrypted flag makes
            // WriteSmxToXml round doubles first, which for the latest version also changes the
            // in-memory model.
            using (FileStream fs = new FileStream(smxFile, FileMode.Create))
            using (StreamWriter writer = new StreamWriter(fs))
            {
                WriteSmxToXml(_smx, writer, version, false, 0);
            }
        }

        /// <summary>
        /// Saves the model as an encrypted file.
        /// </summary>
        public void SaveAsEncrypted(string smxFile, SMXVersion version, string passPhrase)
        {
            // Key and vector are derived exactly as in LoadEncrypted; any change here must be
            // mirrored there.
            byte[] initVectorBytes = Encoding.UTF8.GetBytes(_encryptionInitVector);
            byte[] passwordBytes = Encoding.UTF8.GetBytes(passPhrase);
            byte[] saltValueBytes = Encoding.UTF8.GetBytes(_encryptionSaltValue);

            Rfc2898DeriveBytes password = new Rfc2898DeriveBytes(passwordBytes, saltValueBytes, _encryptionPasswordIterations);
            byte[] keyBytes = password.GetBytes(_encryptionKeySize / 8);
            RijndaelManaged symmetricKey = new RijndaelManaged();
            symmetricKey.Mode = CipherMode.CBC;

            using (ICryptoTransform encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes))
            {
              // Writer, compressor and cipher are disposed inner to outer, so text is flushed into
              // Deflate, Deflate writes its final block and the crypto stream writes the padded
              // last block before the file closes; reordering these layers produces files
              // LoadEncrypted cannot read.
              using (FileStream fs = new FileStream(smxFile, FileMode.Create))
              using (CryptoStream cryptoStream = new CryptoStream(fs, encryptor, CryptoStreamMode.Write))
              using (DeflateStream compressionStream = new DeflateStream(cryptoStream, CompressionMode.Compress))
              using (StreamWriter writer = new StreamWriter(compressionStream))
              {
                // No simple mode and no rounding on this path.
                WriteSmxToXml(_smx, writer, version);
              }
            }
        }

        /// <summary>
        /// Saves as the latest version, with rounding.
        /// </summary>
        public void SaveAs(string smxFile)
        {
            SaveAs(smxFile, SMXVersion.LatestVersion);
        }

        /// <summary>
        /// Saves encrypted as the latest version, without rounding.
        /// </summary>
        public void SaveAsEncrypted(string encryptedSmxFile, string passPhrase)
        {
            SaveAsEncrypted(encryptedSmxFile, SMXVersion.LatestVersion, passPhrase);
        }

        /// <summary>
        /// Makes a deep copy by serializing to XML and parsing it back, so the copy shares no
        /// objects with this model and has passed the same schema validation as a loaded file.
        /// Doubles are not rounded, but the xsi:type purge still runs on this model, and empty
        /// area-support tessellations come back as null in the copy.
        /// </summary>
        public Model Clone()
        {
            string xml;
            using (StringWriter textWriter = new StringWriter())
            {
                WriteSmxToXml(_smx, textWriter, SMXVersion.LatestVersion);
            
                xml = textWriter.ToString();
            }

            using (StringReader textReader = new StringReader(xml))
            {
                SMXModel deepCopyModel = ReadSmxFromXml(textReader.ReadToEnd());
                return new Model(deepCopyModel);
            }
        }

        /// <summary>
        /// Copies code labels of bars in incoming smx model to bars of the smx model (this instance) with the same Revit id, if missing.
        /// </summary>
        /// <param name="smx">
        /// Source model.
        /// </param>
        public virtual void MergeAdditionalAttribs(Model smx)
        {
            // Two passes: the first maps each non-empty RevitId in the incoming model to its bar's
            // code label, keeping the first bar for a duplicate id and skipping bars without a
            // label; the second fills only local bars whose label is null or empty. Example:
            // incoming bars with RevitId 7 labelled C1 and then C2 give 7 → C1, so a local bar
            // with RevitId 7 and an empty label becomes C1, while one labelled B4 keeps B4.
            try
            {
              Dictionary<string, string> CodeLabelsByRevitId = new Dictionary<string, string>();

              foreach (Bar bar in smx.Data.Bars)
              {
                  string revitId = ExternalParameters.GetSmxAttribute(bar, "RevitId");
                  if (revitId != null && revitId.Length > 0 && !CodeLabelsByRevitId.ContainsKey(revitId) && bar.CodeLabel != null)
                  {
                      CodeLabelsByRevitId.Add(revitId, bar.CodeLabel);                  
                  }
              }

              foreach (var bar in Data.Bars)
              {
                  if (bar.CodeLabel == null || bar.CodeLabel.Length == 0 )
                  { 
                      string revitId = ExternalParameters.GetSmxAttribute(bar, "RevitId");
                      if (revitId != null && revitId.Length > 0 && CodeLabelsByRevitId.ContainsKey(revitId))
                      {
                          string value = CodeLabelsByRevitId[revitId];
                          if (value != null)
                          {
                              bar.CodeLabel = value;
                          }
                      }
                  }
              }
            }
            catch (Exception)
            {   // Catching all exceptions here, SMXModel might not have Bars
            }
        }
        /// <summary>
        /// Builds a transfer plan between this model and the incoming one with no range selection
        /// and a DummyObserver, then applies it through the overload below.
        /// </summary>
        public virtual void MergeForeignAttribsAndElemsFrom(Model smx, string nativeIdName, bool mergeUnknownElements = false)
        {
            var dummyObserver = new DummyObserver();

            var transfer = new TransferPlanner(this, smx, /* destRangeSelection */ null , nativeIdName, dummyObserver);

            var plan = transfer.CreatePlan();
            MergeForeignAttribsAndElemsFrom(smx, plan, nativeIdName, mergeUnknownElements);
        }

        /// <summary>
        /// Merges in a fixed order: external parameters, model-level attributes, per-element
        /// attributes for update actions, then optionally inserted elements. Attributes already
        /// present here are never overwritten, except RevitVector at model level.
        /// </summary>
        public void MergeForeignAttribsAndElemsFrom(Model smx, TransferPlan plan, string nativeIdName = null, bool mergeUnknownElements = false)
        { 
            MergeExtParams(smx);
            MergeDataAttribs(smx);
            foreach (var action in plan.Actions.Where(a => a.Kind == TransferAction.ActionKind.update))
            {
                var baseElements = plan.getBaseEntities<Element>(action);
                var incomingElements = plan.getIncomingEntities<Element>(action);
                // Attributes are copied only when an update has exactly one incoming element, and
                // then to every base element of that action; updates with several incoming
                // elements change nothing.
                if (incomingElements.Count() == 1)
                {
                    foreach (var baseElem in baseElements) { 
                        MergeAnyAttr(incomingElements.First().AnyAttr, baseElem.AnyAttr);
                    }
                }
            }

            // Element insertion needs both a native id name and mergeUnknownElements; otherwise
            // insert actions are ignored.
            if (nativeIdName != null && mergeUnknownElements) { 

                foreach (var action in plan.Actions.Where(a => a.Kind == TransferAction.ActionKind.insert))
                {
                    var incomingElements = plan.getIncomingEntities<Element>(action);
                    if (incomingElements.Count() > 0)
                    {
                       foreach (var incomingElem in incomingElements)
                        {
                            var nativeId = ExternalParameters.GetSmxAttribute(incomingElem, nativeIdName);
                            // Only incoming elements whose native id equals UNKNOWN_FOR_NATIVE_ID
                            // are copied. The incoming object itself loses that attribute, gets Id
                            // 0 and is added to this model, so the incoming model's element is
                            // changed too.
                            if (nativeId == UNKNOWN_FOR_NATIVE_ID)
                            {   // in some cases (eg. SMXEditor) it is necessary to add whole object hierarchy from incoming model to the editing model.
                                ExternalParameters.DeleteSmxAttribute(incomingElem, nativeIdName);
                                incomingElem.Id = 0;
                                DeepCopyElementFrom(plan.IncomingModel, action.AffectedTable, incomingElem);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Creates whole object hierarchy from incoming model, and assigns it to smx model (this instance) with new ids.
        /// </summary>
        void DeepCopyElementFrom(Model srcModel, ETable table, Element elementToCopyFrom)
        {
            // Only panels and bars are copied; elements of any other table are skipped without
            // error.
            switch (table)
            {
                case ETable.Panels:
                    DeepCopyPanelFrom(srcModel, (Panel)elementToCopyFrom);
                    break;
                case ETable.Bars:
                    DeepCopyBarFrom(srcModel, (Bar)elementToCopyFrom);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Moves an incoming panel into this model: node ids on its faces and holes are remapped
        /// first, then its panel section is matched by name or added, and the panel is added last,
        /// once its references point into this model. If the source has no panel section with the
        /// panel's id, that id is left as it was.
        /// </summary>
        void DeepCopyPanelFrom(Model srcModel, Panel panel)
        {
            foreach (var face in panel.Faces)
            {
                DeepCopyNodesForFace(srcModel, face);
            }
            foreach (var face in panel.Holes)
            {
                DeepCopyNodesForFace(srcModel, face);
            }
            PanelSection panelSection;
            bool panelSectionCopied = false;
            // A section with the same name here is reused rather than copied, so names serve as
            // the identity of sections across models.
            if (srcModel.Data.PanelSectionsById.TryGetValue(panel.PanelSectionId, out panelSection))
            {
                bool panelSectionFoundOnPlace = false;
                foreach (var newInnermodelPanelSection in this.Data.PanelSections)
                {
                    if (newInnermodelPanelSection.Name == panelSection.Name)
                    {
                        panel.PanelSectionId = newInnermodelPanelSection.Id;
                        panelSectionFoundOnPlace = true;
                        break;
                    }
                }
                if (!panelSectionFoundOnPlace)
                {
                    panelSection.Id = 0; // reset id after serialization, new id will be generated
                    this.Data.PanelSections.Add(panelSection);
                    // The id is read after Add, relying on the add to have given the reset section
                    // its new id.
                    panel.PanelSectionId = panelSection.Id;
                    panelSectionCopied = true;
                }
            }
            PanelSection panelSection2;
            Material material;
            // The material is resolved only when the section was newly added; a reused section
            // keeps the material it already has here. The added section's MaterialId still holds
            // the source id at this point, which is why it is looked up in the source model.
            if (panelSectionCopied && this.Data.PanelSectionsById.TryGetValue(panel.PanelSectionId, out panelSection2)
                && srcModel.Data.MaterialsById.TryGetValue(panelSection2.MaterialId, out material))
            {
                bool materialFoundOnPlace = false;
                foreach (var newInnermodelMaterial in this.Data.Materials)
                {
                    if (newInnermodelMaterial.Name == material.Name)
                    {
                        panelSection2.MaterialId = newInnermodelMaterial.Id;
                        materialFoundOnPlace = true;
                        break;
                    }
                }
                if (!materialFoundOnPlace)
                {
                    material.Id = 0; // reset id after serialization, new id will be generated
                    this.Data.Materials.Add(material);
                    panelSection2.MaterialId = material.Id;
                }
            }
            this.Data.Panels.Add(panel);
        }


        /// <summary>
        /// Replaces each node id of a contour, in its node list and in every curve's tessellation,
        /// with the id of the matching node in this model as returned by EnsureNode. Ids are
        /// rewritten in place in the incoming contour; the node list may be null, but the curve
        /// list is expected to exist.
        /// </summary>
        void DeepCopyNodesForFace(Model srcModel, Contour face) { 
            if (face.Nodes != null)
            {
                for (int i = 0; i < face.Nodes.Count; ++i)
                {
                    long nodeId = face.Nodes[i];
                    var node = this.Data.EnsureNode(srcModel.Data.NodesById[nodeId]);
                    face.Nodes[i] = node.Id;
                }
            }
            foreach (var curve in face.Curves) { 
                if (curve.Tessellation != null)
                {
                    for (int i = 0; i < curve.Tessellation.Count; ++i)
                    {
                        long nodeId = curve.Tessellation[i];
                        var node = this.Data.EnsureNode(srcModel.Data.NodesById[nodeId]);
                        curve.Tessellation[i] = node.Id;
                    }
                }
            }
        }

        /// <summary>
        /// Same remapping as for panels, applied to the bar's tessellation, start node and end
        /// node; section and material are then each matched by name or added. Unlike panels, the
        /// material is resolved from the bar's own MaterialId whether or not the section was
        /// reused.
        /// </summary>
        void DeepCopyBarFrom(Model srcModel, Bar bar)
        {
            if (bar.Tessellation != null)
            {
                for (int i = 0; i < bar.Tessellation.Count; ++i)
                {
                    long nodeId = bar.Tessellation[i];
                    var node = this.Data.EnsureNode(srcModel.Data.NodesById[nodeId]);
                    bar.Tessellation[i] = node.Id;
                }
            }
            bar.StartNode = this.Data.EnsureNode(srcModel.Data.NodesById[bar.StartNode]).Id;
            bar.EndNode = this.Data.EnsureNode(srcModel.Data.NodesById[bar.EndNode]).Id;
            Section section;
            if (srcModel.Data.SectionsById.TryGetValue(bar.SectionId, out section))
            {
                bool sectionFoundOnPlace = false;
                foreach (var newInnermodelSection in this.Data.Sections)
                {
                    if (newInnermodelSection.Name == section.Name)
                    {
                        bar.SectionId = newInnermodelSection.Id;
                        sectionFoundOnPlace = true;
                        break;
                    }
                }
                if (!sectionFoundOnPlace)
                {
                    section.Id = 0; // reset id after serialization, new id will be generated
                    this.Data.Sections.Add(section);
                    bar.SectionId = section.Id;
                }
            }
            Material material;
            if (srcModel.Data.MaterialsById.TryGetValue(bar.MaterialId, out material))
            {
                bool materialFoundOnPlace = false;
                foreach (var newInnermodelMaterial in this.Data.Materials)
                {
                    if (newInnermodelMaterial.Name == material.Name)
                    {
                        bar.MaterialId = newInnermodelMaterial.Id;
                        materialFoundOnPlace = true;
                        break;
                    }
                }
                if (!materialFoundOnPlace)
                {
                    material.Id = 0; // reset id after serialization, new id will be generated
                    this.Data.Materials.Add(material);
                    bar.MaterialId = material.Id;
                }
            }
            this.Data.Bars.Add(bar);
        }

        /// <summary>
        /// MergeAnyAttr keeps existing values, so RevitVector is then overridden separately.
        /// Example: incoming value A against local value B leaves B after the merge and A after the
        /// override; if the local model has none, the merge adds the incoming attribute and the
        /// override finds nothing to change.
        /// </summary>
        void MergeDataAttribs(Model smx)
        {
            var incomingAnyAttr = smx.Data.AnyAttr;
            var outputAnyAttr = this.Data.AnyAttr;

            MergeAnyAttr(incomingAnyAttr, outputAnyAttr);
            OverrideRevitVector(incomingAnyAttr, outputAnyAttr);
        }

        /// <summary>
        /// Adds the attributes of srcAnyAttr whose names are not yet present in destAnyAttr.
        /// Existing attributes of destAnyAttr are not overwritten.
        /// </summary>
        static void MergeAnyAttr(ObservableCollection<XmlAttribute> srcAnyAttr, ObservableCollection<XmlAttribute> destAnyAttr)
        {
            // Nothing happens when the destination list is null. Names compare by the attribute's
            // qualified Name, and the incoming XmlAttribute objects themselves are added, not
            // clones.
            if (destAnyAttr != null)
            {
                foreach (var srcAttr in srcAnyAttr)
                {
                    if (destAnyAttr.All(n => n.Name != srcAttr.Name))
                    {
                        destAnyAttr.Add(srcAttr);
                    }
                }
            }
        }

        /// <summary>
        /// Copies the incoming RevitVector value onto the existing local attribute; it never adds
        /// the attribute and does nothing when either list or either attribute is missing. Only the
        /// first attribute with that name in each list counts.
        /// </summary>
        static void OverrideRevitVector(ObservableCollection<XmlAttribute> srcAnyAttr, ObservableCollection<XmlAttribute> destAnyAttr)
        {
            string _attrRevitVector = "RevitVector";
            if ((destAnyAttr != null) && (srcAnyAttr != null))
            {
                var srcAttr = srcAnyAttr.FirstOrDefault(p => p.Name == _attrRevitVector);
                var destAttr = destAnyAttr.FirstOrDefault(r => r.Name == _attrRevitVector);
                if ( (srcAttr != null) && (destAttr != null) && (destAttr.Value != srcAttr.Value))
                {
                      destAttr.Value = srcAttr.Value;
                }
            }
        }

        /// <summary>
        /// Adds incoming external parameter items whose Name is not present here and keeps existing
        /// ones; nothing is merged unless both Any lists exist. Being virtual, a derived class may
        /// replace this rule.
        /// </summary>
        protected virtual void MergeExtParams(Model smx)
        {
            var incomingExPs = smx.Data.ExternalParams;
            var outputParams = this.Data.ExternalParams;
            if (incomingExPs.Any != null && outputParams.Any != null)
            { 
                foreach (var srcItem in incomingExPs.Any)
                {
                    if (outputParams.Any.All(n => n.Name != srcItem.Name))
                    {
                        outputParams.Any.Add(srcItem);
                    }
                }
            }
        }

        /// <summary>
        /// Maps each table value to the matching collection of the wrapped model; an unmapped value
        /// throws NotImplementedException. It covers the same 17 tables as IsSelectableEntity, so
        /// GetFullSelection never reaches the throw.
        /// </summary>
        internal IEnumerable<Element> GetTable(ETable table)
        {
            switch(table)
            {
                case ETable.Nodes: return Data.Nodes;
                case ETable.Bars: return Data.Bars;
                case ETable.Panels: return Data.Panels;
                case ETable.PointSupports: return Data.PointSupports;
                case ETable.LineSupports: return Data.LineSupports;
                case ETable.AreaSupports: return Data.AreaSupports;
                case ETable.RigidLinks: return Data.RigidLinks;
                case ETable.Levels: return Data.Levels;
                case ETable.Loads: return Data.Loads;
                case ETable.LoadCombinations: return Data.LoadCombinations;
                case ETable.LoadCases: return Data.LoadCases;
                case ETable.AreaSupportTypes: return Data.AreaSupportTypes;
                case ETable.LineSupportTypes: return Data.LineSupportTypes;
                case ETable.PointSupportTypes: return Data.PointSupportTypes;
                case ETable.PanelSections: return Data.PanelSections;
                case ETable.Sections: return Data.Sections;
                case ETable.Materials: return Data.Materials;
                default:
                    throw new NotImplementedException("table: " + table.ToString());
            }
        }

        /// <summary>
        /// Adds an element to the collection chosen by table; the element must be of that table's
        /// type, or the cast throws InvalidCastException.
        /// </summary>
        internal void AddElement(ETable table, Element element)
        {
            switch(table)
            {
                case ETable.Nodes: Data.Nodes.Add((Node)element); break;
                case ETable.Bars: Data.Bars.Add((Bar)element); break;
                case ETable.Panels: Data.Panels.Add((Panel)element); break;
                case ETable.PointSupports: Data.PointSupports.Add((PointSupport)element); break;
                case ETable.LineSupports: Data.LineSupports.Add((LineSupport)element); break;
                case ETable.AreaSupports: Data.AreaSupports.Add((AreaSupport)element); break;
                case ETable.RigidLinks: Data.RigidLinks.Add((RigidLink)element); break;
                case ETable.Levels: Data.Levels.Add((Level)element); break;
                case ETable.Loads: Data.Loads.Add((Load)element); break;
                case ETable.LoadCombinations: Data.LoadCombinations.Add((LoadCombination)element); break;
                case ETable.LoadCases: Data.LoadCases.Add((LoadCase)element); break;
                case ETable.PanelSections: Data.PanelSections.Add((PanelSection)element); break;
                case ETable.Sections: Data.Sections.Add((Section)element); break;
                case ETable.AreaSupportTypes: Data.AreaSupportTypes.Add((AreaSupportType)element); break;
                case ETable.LineSupportTypes: Data.LineSupportTypes.Add((LineSupportType)element); break;
                case ETable.PointSupportTypes: Data.PointSupportTypes.Add((PointSupportType)element); break;
                case ETable.Materials: Data.Materials.Add((Material)element); break;
                default:
                    throw new NotImplementedException("table: " + table.ToString());
            }
        }

        /// <summary>
        /// Returns one list: a snapshot of the current nodes, which later additions to the model do
        /// not change.
        /// </summary>
        private IEnumerable<List<Element>> getAllCollections()
        {
            return new List<List<Element>>() { Data.Nodes.Cast<Element>().ToList() };
        }

        /// <summary>
        /// Looks an element up by SMX id through the by-id index of the chosen table; unmapped
        /// tables throw NotImplementedException.
        /// </summary>
        internal Element GetEntity(ETable table, long smxId)
        {
            switch (table)
            {
                case ETable.Nodes: return Data.NodesById[smxId];
                case ETable.Bars: return Data.BarsById[smxId];
                case ETable.Panels: return Data.PanelsById[smxId];
                case ETable.PointSupports: return Data.PointSupportsById[smxId];
                case ETable.LineSupports: return Data.LineSupportsById[smxId];
                case ETable.AreaSupports: return Data.AreaSupportsById[smxId];
                case ETable.Levels: return Data.LevelsById[smxId];
                case ETable.Loads: return Data.LoadsById[smxId];
                case ETable.LoadCombinations: return Data.LoadCombinationsById[smxId];
                case ETable.LoadCases: return Data.LoadCasesById[smxId];
                case ETable.RigidLinks: return Data.RigidLinksById[smxId];
                case ETable.PanelSections: return Data.PanelSectionsById[smxId];
                case ETable.Sections: return Data.SectionsById[smxId];
                case ETable.AreaSupportTypes: return Data.AreaSupportTypesById[smxId];
                case ETable.LineSupportTypes: return Data.LineSupportTypesById[smxId];
                case ETable.PointSupportTypes: return Data.PointSupportTypesById[smxId];
                case ETable.Materials: return Data.MaterialsById[smxId];
                default:
                    throw new NotImplementedException("table: " + table.ToString());
            }
        }


        /// <summary>
        /// Retrieves id from all selectable object in the model. Used for Full Selection functionality.
        /// </summary>
        public IEnumerable<string> GetFullSelection(string nativeIdName)
        {
            // Collects the non-empty native ids of all elements in every selectable table, table
            // by table in enum order; duplicates are kept. Distinct guards against enum members
            // sharing a value, which would otherwise visit the same table twice.
            var selectedIds = new List<string>();

            foreach (ETable table in Enum.GetValues(typeof(ETable)).Cast<ETable>().Distinct())
            {
                if (IsSelectableEntity(table)) { 
                    foreach (Element element in GetTable(table))
                    {
                        string nativeId = element.GetSmxAttribute(nativeIdName);

                        if (nativeId != null && nativeId != "")
                        { 
                            selectedIds.Add(nativeId);
                        }
                    }
                }
            }

            return selectedIds;
        }

        /// <summary>
        /// Lists 17 tables as selectable; any other value gives false.
        /// </summary>
        public static bool IsSelectableEntity(ETable table)
        {
            switch (table)
            {
                case ETable.Nodes:
                case ETable.Bars:
                case ETable.Panels:
                case ETable.AreaSupports:
                case ETable.RigidLinks:
                case ETable.Levels:
                case ETable.Loads:
                case ETable.PanelSections:
                case ETable.Sections:
                case ETable.LineSupports:
                case ETable.PointSupports:
                case ETable.LoadCombinations:
                case ETable.LoadCases:
                case ETable.AreaSupportTypes:
                case ETable.LineSupportTypes:
                case ETable.PointSupportTypes:
                case ETable.Materials:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Retrieves selection from any attributes at object level
        /// </summary>
        /// <param name="nativeIdName"></param>
        public static IEnumerable<string> GetSelection(SMXModel smx, string nativeIdName)
        {
            // Reads the attribute named nativeIdName plus Selection and splits it on single
            // spaces. Example: nativeIdName RevitId reads RevitIdSelection, and a value of 12 7
            // gives 12 and 7. A missing attribute gives an empty list, while an empty value gives
            // one empty string.
            string nativeSelectionName = GetNativeSelectionName(nativeIdName);

            string attrValue = ExternalParameters.GetSmxAttribute(smx.AnyAttr, nativeSelectionName);

            if (attrValue == null)
            {
                return new List<string>();
            }

            return attrValue.Split(' ').ToList();
        }

        /// <summary>
        /// Retrieves selection from any attributes at object level
        /// </summary>
        /// <param name="nativeIdName"></param>
        public IEnumerable<string> GetSelection(string nativeIdName)
        {
            // Same lookup as the static overload, on this model's attributes.
            string nativeSelectionName = GetNativeSelectionName(nativeIdName);

            string attrValue = ExternalParameters.GetSmxAttribute(Data.AnyAttr, nativeSelectionName);

            if (attrValue == null)
            {
                return new List<string>();
            }

            return attrValue.Split(' ').ToList();
        }

        const string ATTR_NAME_SELECTION_SUFFIX = "Selection";

        /// <summary>
        /// Selection attribute names are the id attribute name with the Selection suffix appended.
        /// </summary>
        private static string GetNativeSelectionName(string nativeIdName)
        {
            return nativeIdName + ATTR_NAME_SELECTION_SUFFIX;
        }

        /// <summary>
        /// Sets selection into any attributes at object level
        /// </summary>
        public void SetSelection(string nativeIdName, IEnumerable<string> selectionStr)
        {
            // Writes the ids sorted and joined by single spaces, the format GetSelection splits.
            // Sorting uses the default string comparer, so ids order as text: 9, 10 and 2 are
            // written as 10 2 9. An empty selection writes an empty string, which GetSelection
            // reads back as one empty id.
            string nativeSelectionName = GetNativeSelectionName(nativeIdName);

            StringBuilder selectionStrBuiler = new StringBuilder();
            bool firstItem = true;
            foreach (var id in selectionStr.OrderBy(id => id))
            {

                if (!firstItem)
                    selectionStrBuiler.Append(" ");

                selectionStrBuiler.Append(id);

                firstItem = false;
            }
            var selectedIdsStr = selectionStrBuiler.ToString();

            ExternalParameters.SetSmxAttribute(Data.AnyAttr,
                nativeSelectionName, selectedIdsStr);
        }

        /// <summary>
        /// Native id value that marks an incoming element as unknown here;
        /// MergeForeignAttribsAndElemsFrom deep-copies such elements when mergeUnknownElements is
        /// set.
        /// </summary>
        public const string UNKNOWN_FOR_NATIVE_ID = "-1";

        /// <summary>
        /// Only bars and panels count: a model with nodes, loads or materials but no bars or panels
        /// is reported empty.
        /// </summary>
        internal bool IsModelEmpty()
        {
            return (Data.Bars.Count + Data.Panels.Count == 0);
        }
    }
}
