/*
 * Stores SMX data on the project information element in two ways: as a text shared parameter bound
 * to the project information category, and as extensible storage entities. One schema holds a
 * single string. A second holds a map from element id to string, whose value defaults to a
 * checksum built from a material's parameters and those of its structural asset. Schemas are
 * looked up by fixed GUID and created on first write, so reads return null or false until a write
 * has happened. The writing methods change the document and, per the Revit API, need an open
 * transaction.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    public class RevitProjectInfo : RevitBaseTool
    {
        /// <summary>
        /// Parameter name and the shared parameter file name for the main SMX data; the file is
        /// expected next to the executing assembly.
        /// </summary>
        public const string ParamNameImportedSmx = "SmxImportedSmx";
        public const string ParametersFile = "SMXParams.txt";

        //Extensible Storage constants
        private const string ExtensibleStorageSchemaId = "77998FFB-1BD8-4EB3-8180-6A34ECF69CFB";
        /// <summary>
        /// The version is only written into the schema documentation text, as "Version1"; nothing
        /// reads it back.
        /// </summary>
        private const int ExtensibleStorageVersion = 1; //Storage version of the Schema
        private const string ExtensibleStorageParamName = "SMX";
        private const string ExtensibleStorageSchemaName = "SMXdata";

        /// <summary>
        /// Parameter name and file name for the labels data.
        /// </summary>
        public const string LabelsParamNameImportedSmx = "SmxAutoLabels";
        public const string LabelsParametersFile = "SMXAutoLabels.txt";

        //Extensible Storage constants for labels
        private const string LabelsExtensibleStorageSchemaId = "49B3CFBC-0C86-4831-BA2E-65AAA2D59F30";
        /// <summary>
        /// Labels schema version, recorded the same way as the main schema version.
        /// </summary>
        private const int LabelsExtensibleStorageVersion = 1; //Storage version of the Schema
        private const string LabelsExtensibleStorageParamName = "Labels";
        private const string LabelsExtensibleStorageSchemaName = "LabelsData";

        public RevitProjectInfo(RevitAccess revitAccess) : base(revitAccess) { }

        /// <summary>
        /// Returns the directory of the executing assembly by cutting at the last backslash.
        /// Returns "" when there is no backslash or the only one is at index 0.
        /// </summary>
        protected string GetCurrentDir()
        {
            var assemblyLocation = Assembly.GetExecutingAssembly().Location;
            var lastSlashIdx = assemblyLocation.LastIndexOf("\\");
            if(lastSlashIdx > 0)
            {
                return assemblyLocation.Substring(0, lastSlashIdx);
            }
            return "";
        }

        /// <summary>
        /// When GetCurrentDir returns "", Path.Combine yields just the file name, which then
        /// resolves against the process working directory.
        /// </summary>
        public string GetParamFileLocation()
        {
            return Path.Combine(GetCurrentDir(), ParametersFile);
        }

        /// <summary>
        /// Writes a text value to the named project information parameter. If the parameter is
        /// missing, it is defined in the SMX shared parameter file and bound to project
        /// information, then found again.
        /// </summary>
        public void SetRevitSharedParameter(string name, string value)
        {
            Parameter existingParam = null;
            // Matching is by exact definition name; the first match wins.
            foreach (Parameter p in RevitAccess.RevitDocument.ProjectInformation.Parameters)
            {
                if (p.Definition.Name == name)
                {
                    existingParam = p;
                    break;
                }
            }

            // Saved so the user's shared parameter file setting can be put back after the SMX file
            // is swapped in.
            var oldFileName = RevitAccess.RevitApp.SharedParametersFilename;
            if (existingParam == null)
            {
                var sharedParamFileLocation = GetParamFileLocation();
                // With no parameter and no SMX parameter file, the method returns silently and
                // nothing is written.
                if (!File.Exists(sharedParamFileLocation))
                {
                    return;
                }

                // OpenSharedParameterFile reads whichever file SharedParametersFilename points to,
                // so the path must be set first.
                RevitAccess.RevitApp.SharedParametersFilename = sharedParamFileLocation;
                DefinitionFile df = RevitAccess.RevitApp.OpenSharedParameterFile();
                DefinitionGroups dGroups = df.Groups;

                // The group and the definition are reused when present, so repeated calls do not
                // add duplicates to the file.
                var smxSharedParamsGroup = dGroups.get_Item("SmxParameters");
                if (smxSharedParamsGroup == null)
                {
                    smxSharedParamsGroup = dGroups.Create("SmxParameters");
                }

                Definition smxParamDefinition = smxSharedParamsGroup.Definitions.get_Item(name);
                if (smxParamDefinition == null)
                {
                    // Defines the parameter as plain text, matching the strings passed to Set and
                    // read back with AsString.
                    Autodesk.Revit.DB.ExternalDefinitionCreationOptions defOptions = new ExternalDefinitionCreationOptions(name, SpecTypeId.String.Text);
                    smxParamDefinition = smxSharedParamsGroup.Definitions.Create(defOptions);
                }

                BindingMap bm = RevitAccess.RevitDocument.ParameterBindings;

                // Binds only when no binding exists. An instance binding on the project
                // information category makes the parameter appear on that single element, grouped
                // under Data.
                var bind = bm[smxParamDefinition];
                if (bind == null)
                {
                    CategorySet catSet = RevitAccess.RevitApp.Create.NewCategorySet();
                    Category myCategory = RevitAccess.RevitDocument.Settings.Categories[BuiltInCategory.OST_ProjectInformation];
                    catSet.Insert(myCategory);
                    InstanceBinding insbind = RevitAccess.RevitApp.Create.NewInstanceBinding(catSet);
                    bm.Insert(smxParamDefinition, insbind, BuiltInParameterGroup.PG_DATA);
                }
                // The parameter collection is searched again because the new binding is what makes
                // the parameter show up on the element.
                foreach (Parameter p in RevitAccess.RevitDocument.ProjectInformation.Parameters)
                {
                    if (p.Definition.Name == name)
                    {
                        existingParam = p;
                        break;
                    }
                }
            }

            if(existingParam == null)
            {
                throw new InvalidOperationException("Unable to create a new SMX parameter in Revit!");
            }

            existingParam.Set(value);
            RevitAccess.RevitApp.SharedParametersFilename = oldFileName;
        }

        /// <summary>
        /// Returns the named project information parameter as a string, or null when it does not
        /// exist or has no value.
        /// </summary>
        public string GetRevitSharedParameter(string name)
        {
            Parameter existingParam = null;
            foreach (Parameter p in RevitAccess.RevitDocument.ProjectInformation.Parameters)
            {
                if (p.Definition.Name == name)
                {
                    existingParam = p;
                    break;
                }
            }

            if (existingParam != null && existingParam.HasValue)
            {
                return existingParam.AsString();
            }

            return null;
        }

        /// <summary>
        /// Replaces the main SMX entity on project information with one holding val. On first use
        /// in a session it registers the schema, with one string field. Exceptions are only traced,
        /// so a failed write is silent to the caller.
        /// </summary>
        public void SetRevitExtensibleStorageParameter(string val)
        {
            try
            {
                Guid schemaGuid = new Guid(ExtensibleStorageSchemaId);
                Schema projectParamsSchema = Schema.Lookup(schemaGuid);
                if (projectParamsSchema == null)
                {
                    SchemaBuilder builder = new SchemaBuilder(schemaGuid);
                    builder.SetSchemaName(ExtensibleStorageSchemaName);
                    builder.SetDocumentation("Version" + ExtensibleStorageVersion);
                    builder.AddSimpleField(ExtensibleStorageParamName, typeof(string));
                    projectParamsSchema = builder.Finish();
                }

                // A fresh entity is built each time, so any earlier value is overwritten, not
                // merged.
                Entity entity = new Entity(projectParamsSchema);
                Field projectParamField = projectParamsSchema.GetField(ExtensibleStorageParamName);
                entity.Set(ExtensibleStorageParamName, val);
                RevitAccess.RevitDocument.ProjectInformation.SetEntity(entity);
            }
            catch (System.Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Returns the stored SMX string, or null when the schema is not registered in this session
        /// or project information carries no entity for it.
        /// </summary>
        public string GetRevitExtensibleStorageParameter()
        {
            Guid schemaGuid = new Guid(ExtensibleStorageSchemaId);
            Schema projectParamsSchema = Schema.Lookup(schemaGuid);
            if (projectParamsSchema != null)
            {
                Entity entity = RevitAccess.RevitDocument.ProjectInformation.GetEntity(projectParamsSchema);
                // The GUID check tells a real entity apart from the empty one GetEntity hands back
                // when nothing is stored.
                if (entity != null && entity.SchemaGUID == schemaGuid)
                {
                    Field projectParamField = projectParamsSchema.GetField(ExtensibleStorageParamName);
                    return entity.Get<string>(projectParamField);
                }
            }

            return null;
        }

        /// <summary>
        /// Reports whether project information holds a valid entity of the main schema. It is false
        /// when the schema is not registered.
        /// </summary>
        internal bool IsRevitExtensibleStorageParameter()
        {
            Guid schemaGuid = new Guid(ExtensibleStorageSchemaId);
            Schema projectParamsSchema = Schema.Lookup(schemaGuid);
            if (projectParamsSchema != null)
            {
                Entity entity = RevitAccess.RevitDocument.ProjectInformation.GetEntity(projectParamsSchema);
                if (entity.IsValid())
                {
                    return true;
                }
            }

            return false;

        }

        /// <summary>
        /// Deletes the main entity from project information. The schema itself stays registered.
        /// </summary>
        internal void RemoveRevitExtensibleStorageParameter()
        {
            Guid schemaGuid = new Guid(ExtensibleStorageSchemaId);
            Schema projectParamsSchema = Schema.Lookup(schemaGuid);
            if (projectParamsSchema != null)
            {
                RevitAccess.RevitDocument.ProjectInformation.DeleteEntity(projectParamsSchema);
            }

        }

        /// <summary>
        /// Stores val under revitId in the labels map on project information, replacing any earlier
        /// value for that id. Returns true only when the map entity had to be created; updates and
        /// failures, which are traced, return false.
        /// </summary>
        public bool SetRevitLabelsExtensibleStorageParameter(ElementId revitId, string val)
        {
            bool newRecord = false;
            try
            {
                Guid schemaGuid = new Guid(LabelsExtensibleStorageSchemaId);
                Schema labelsSchema = Schema.Lookup(schemaGuid);
                if (labelsSchema == null)
                {
                    SchemaBuilder builder = new SchemaBuilder(schemaGuid);
                    builder.SetSchemaName(LabelsExtensibleStorageSchemaName);
                    builder.SetDocumentation("Version" + LabelsExtensibleStorageVersion);
                    // A map field keyed by element id lets one entity on project information hold
                    // labels for many elements.
                    builder.AddMapField(LabelsExtensibleStorageParamName, typeof(ElementId), typeof(string));
                    labelsSchema = builder.Finish();
                }

                Entity storedDataEntriesEntity = RevitAccess.RevitDocument.ProjectInformation.GetEntity(labelsSchema);
                if (storedDataEntriesEntity.IsValid())
                {
                    IDictionary<ElementId, string> existingValues = storedDataEntriesEntity.Get<IDictionary<ElementId, string>>(LabelsExtensibleStorageParamName);
                    // Removing first makes Add act as an overwrite; Add alone would throw on a
                    // duplicate key.
                    existingValues.Remove(revitId);
                    existingValues.Add(revitId, val);
                    // The map read from the entity is a copy, so it has to be set back and the
                    // entity reassigned for the change to persist.
                    storedDataEntriesEntity.Set(LabelsExtensibleStorageParamName, existingValues);
                    RevitAccess.RevitDocument.ProjectInformation.SetEntity(storedDataEntriesEntity);
                }
                else
                {
                    Entity entity = new Entity(labelsSchema);
                    Dictionary<ElementId, string> newValues = new Dictionary<ElementId, string>();
                    newValues.Add(revitId, val);
                    entity.Set<IDictionary<ElementId, string>>(LabelsExtensibleStorageParamName, newValues);
                    RevitAccess.RevitDocument.ProjectInformation.SetEntity(entity);
                    newRecord = true;
                }
            }
            catch(System.Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);    
            }

            return newRecord;
        }

        /// <summary>
        /// Reports whether project information holds a valid labels entity, which is false when the
        /// schema is not registered.
        /// </summary>
        internal bool IsRevitLabelsExtensibleStorageParameter()
        {
            Guid schemaGuid = new Guid(LabelsExtensibleStorageSchemaId);
            Schema labelsSchema = Schema.Lookup(schemaGuid);
            if (labelsSchema != null)
            {
                Entity storedDataEntriesEntity = RevitAccess.RevitDocument.ProjectInformation.GetEntity(labelsSchema);
                if (storedDataEntriesEntity.IsValid())
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Deletes the whole labels map, not a single element's entry.
        /// </summary>
        internal void RemoveRevitLabelsExtensibleStorageParameter()
        {
            Guid schemaGuid = new Guid(LabelsExtensibleStorageSchemaId);
            Schema labelsSchema = Schema.Lookup(schemaGuid);
            if (labelsSchema != null)
            {
                RevitAccess.RevitDocument.ProjectInformation.DeleteEntity(labelsSchema);
            }
        }

        /// <summary>
        /// Builds a fingerprint of a material's parameter values. Returns "" when the id is not a
        /// material. Pass 0 reads the structural asset element, which may be absent, and pass 1
        /// reads the material. Each stored value is folded into a per-type sum.
        /// </summary>
        public string GetCheksum(ElementId revitId)
        {
            var ret = "";
            var mat = RevitAccess.RevitDocument.GetElement(revitId) as Material;
            if (mat != null)
            {

                var param_sum = 0.0;
                var param_products = 0.0;

                long param_integer_sum = 0;
                long param_elementId_sum = 0;
                long param_string_sum = 0;

                for (short i = 0; i < 2; i++)
                {
                    var el = (i == 0) ? RevitAccess.RevitDocument.GetElement(mat.StructuralAssetId) : mat;
                    if (el != null)
                    {
                        foreach (Parameter p in el.Parameters)
                        {
                            if (p.HasValue)
                            {
                                StorageType pType = p.StorageType;

                                ret = p.AsValueString();

                                if (pType == StorageType.Integer) param_integer_sum += p.AsInteger();
                                if (pType == StorageType.Double)
                                {
                                    var doubleValue = p.AsDouble();
                                    // Doubles above 1e6 go into a separate total, written in
                                    // exponent form. This keeps large values from swamping the
                                    // precision of the small-value sum.
                                    if (doubleValue>1e6)
                                    {
                                        param_products += doubleValue;
                                    }
                                    else
                                    {
                                        param_sum += doubleValue;
                                    }
                                }
                                // Uses the 64-bit Value of the id, matching the long accumulator.
                                if (pType == StorageType.ElementId) param_elementId_sum += p.AsElementId().Value;
                                if (pType == StorageType.String)
                                {
                                    var val = p.AsString();
                                    // Sums UTF-16 code units, so "AB" adds 65 + 66 = 131.
                                    // Reordered characters give the same sum.
                                    for (int j = 0; j < val.Length; j++)
                                    {
                                        param_string_sum += val[j];
                                    }
                                 }
                            }
                        }
                    }
                }
                // The format is "v01-integers-ids-strings-smallDoubles-largeDoubles". For example,
                // integers 3 and 4, string "AB", and doubles 2.5 and 2e6 give
                // "v01-7-0-131-2.5-2.00000e+006". The number formatting follows the current
                // culture.
                ret = "v01-" + param_integer_sum.ToString() + "-" + param_elementId_sum.ToString() + "-" + param_string_sum.ToString() + "-" + param_sum.ToString() + "-" + param_products.ToString("e5");
            }
            return ret;
        }
        /// <summary>
        /// Returns the label stored for revitId, or null when the schema, the entity or the key is
        /// absent.
        /// </summary>
        public string GetRevitLabelsExtensibleStorageParameter(ElementId revitId)
        {
            Guid schemaGuid = new Guid(LabelsExtensibleStorageSchemaId);
            Schema labelsSchema = Schema.Lookup(schemaGuid);
            if (labelsSchema != null)
            {
                Entity storedDataEntriesEntity = RevitAccess.RevitDocument.ProjectInformation.GetEntity(labelsSchema);
                if ((storedDataEntriesEntity != null) &&
                    storedDataEntriesEntity.SchemaGUID == schemaGuid)
                {
                    Field storedDataEntriesField = labelsSchema.GetField(LabelsExtensibleStorageParamName);
                    IDictionary<ElementId, string> values = storedDataEntriesEntity.Get<IDictionary<ElementId, string>>(storedDataEntriesField);
                    string value;
                    return values.TryGetValue(revitId, out value) ? value : null;
                }
            }

            return null;
        }

        /// <summary>
        /// Stores the element's current checksum as its label, so a later GetCheksum can be
        /// compared with the stored value.
        /// </summary>
        public bool SetRevitLabelsExtensibleStorageParameter(ElementId revitId)
        {
            return SetRevitLabelsExtensibleStorageParameter(revitId, GetCheksum(revitId));
        }
    }
}
