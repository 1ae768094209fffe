/*
 * Backs the QuavaVanVerifications record with property storage, per-property validation and a copy
 * step. The host sets values and dirty flags, calls Validate once per property and reads any
 * failure text back through get_ValidationError. Validate applies rules that depend on the Action
 * code: Message, ActionData and ExecuteTable become mandatory for particular actions, ExecuteTable
 * must also list existing tables that pass TableIsEasyTable, and Connection must name a known
 * connection. Process ignores the edit mode and only runs PerformCopy. PerformCopy duplicates the
 * current record under the ID held in CopyToID. It does nothing if that ID already exists, and it
 * gives the copy a description no other record uses.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Operators = Microsoft.VisualBasic.CompilerServices.Operators;
using Exact.Data;
using Exact.Common;
using Exact.Core;
using Exact.Repository;
using GarlaTor.General;
using QuavaVan.General.Queries;

namespace QuavaVan.Repository
{
    public class QuavaVanVerifications : ERCBase, IErcValidate, IErcProp, IErcPropDirty, IErcProcess
    {
        private object KeyValue;

        private Dictionary<string, bool> DirtyProps;

        private Dictionary<string, object> Props;

        /// <summary>
        /// Failure texts by property name, filled by Validate and ValidateConnection and read back
        /// by get_ValidationError.
        /// </summary>
        private Dictionary<string, string> ValidationErrors;

        public QuavaVanVerifications()
        {
            DirtyProps = new Dictionary<string, bool>();
            Props = new Dictionary<string, object>();
            ValidationErrors = new Dictionary<string, string>();
        }

        public object get_Value(string PropName)
        {
            if (Props.ContainsKey(PropName))
            {
                return Props[PropName];
            }
            return null;
        }

        public void set_Value(string PropName, object value)
        {
            if (Operators.CompareString(PropName, "KeyValue", TextCompare: false) == 0)
            {
                KeyValue = RuntimeHelpers.GetObjectValue(value);
            }

            if (Props.ContainsKey(PropName))
            {
                Props[PropName] = RuntimeHelpers.GetObjectValue(value);
            }
            else
            {
                Props.Add(PropName, RuntimeHelpers.GetObjectValue(value));
            }
        }

        public void set_Dirty(string PropName, bool value)
        {
            if (Operators.CompareString(PropName, "KeyValue", TextCompare: false) != 0)
            {
                if (DirtyProps.ContainsKey(PropName))
                {
                    DirtyProps[PropName] = value;
                }
                else
                {
                    DirtyProps.Add(PropName, value);
                }
            }
        }

        public string get_ValidationError(string PropName)
        {
            if (ValidationErrors.ContainsKey(PropName))
            {
                return ValidationErrors[PropName];
            }
            return null;
        }

        public void Process(EREditMode EditMode)
        {
            PerformCopy();
        }

        private void PerformCopy()
        {
            // Copying needs a target ID, and the check against the table stops a second copy under
            // the same ID; the record itself is loaded again from its stored ID, not from the
            // values held in Props.
            if (this["CopyToID"] != null && base.conn.QueryUnsecure("select top 1 1 from QuavaVanVerifications where ID = @P1", RuntimeHelpers.GetObjectValue(this["CopyToID"])) == null)
            {
                BusinessComponent source = new BusinessComponent(base.env, "QuavaVanVerifications");
                BusinessComponent copy = new BusinessComponent(base.env, "QuavaVanVerifications");
                source.Edit(RuntimeHelpers.GetObjectValue(this["ID"]));
                copy.AddNew();
                // Every property of the source is carried over first; the lines after this loop
                // then replace the identity, audit and state fields.
                foreach (ERProperty value in source.Props.Values)
                {
                    copy.get_Prop(value.Name).Value = RuntimeHelpers.GetObjectValue(source.get_Prop(value.Name).Value);
                }

                copy.get_Prop("ID").Value = RuntimeHelpers.GetObjectValue(this["CopyToID"]);
                copy.get_Prop("Created").Value = DateAndTime.Now;
                copy.get_Prop("Creator").Value = base.env.ResourceID;
                copy.get_Prop("Modified").Value = DateAndTime.Now;
                copy.get_Prop("Modifier").Value = base.env.ResourceID;
                // The copy always starts inactive, whatever the source's Active value was.
                copy.get_Prop("Active").Value = false;
                int copyNumber = 0;
                string description;
                string suffix;
                while (true)
                {
                    // The description is read again from the copy on each pass, so suffixes
                    // replace each other rather than pile up: " (Copy)", then " (Copy 1)", " (Copy
                    // 2)" and so on. The word is the localized term, with "Copy" as its default
                    // text.
                    description = Conversions.ToString(copy.get_Prop("Description").Value);
                    if (copyNumber == 0)
                    {
                        suffix = $" ({base.env.Term.String(1435, "Copy")})";
                    }
                    else
                    {
                        suffix = $" ({base.env.Term.String(1435, "Copy")} {copyNumber})";
                    }

                    // The result is kept within 255 characters by cutting the base text, not the
                    // suffix. E.g. a 250-character description with the 7-character " (Copy)"
                    // gives 257, so the first 248 characters are kept and the suffix appended,
                    // giving 255.
                    if (checked(description.Length + suffix.Length) > 255)
                    {
                        description = Strings.Left(description, checked(255 - suffix.Length)) + suffix;
                    }
                    else
                    {
                        description += suffix;
                    }

                    // The first description that no existing row uses is taken; any match moves on
                    // to the next number.
                    if (base.conn.QueryUnsecure("select top 1 1 from QuavaVanVerifications where Description = @P1", description) == null)
                    {
                        copy.get_Prop("Description").Value = description;
                        break;
                    }
                    // Checked arithmetic makes an overflowing counter throw instead of wrapping
                    // back to zero.
                    copyNumber = checked(copyNumber + 1);
                }
                // The copy is written as a separate record; it does not change the record being
                // processed.
                copy.Update(SaveMessagesAsError:false);
                source = null;
                copy = null;
            }
        }

        public bool Validate(string PropName)
        {
            bool result = true;
            string errorMessage = "";
            // Message is only required when Action is "M"; with any other action a blank message
            // passes.
            if (Operators.CompareString(PropName, "Message", TextCompare: false) == 0)
            {
                if (Operators.ConditionalCompareObjectEqual(this["Action"], "M", TextCompare: false) && string.IsNullOrWhiteSpace(Conversions.ToString(this["Message"])))
                {
                    errorMessage = base.term.ConstructTerm(1795, "Mandatory", 1778, ":Message");
                }
            }
            else if (Operators.CompareString(PropName, "ActionData", TextCompare: false) == 0)
            {
                // ActionData is required for every action except "M" and "A"; the branches below
                // only pick the wording of the message, e.g. "S" and "T" both report a missing
                // stored procedure.
                if (Operators.ConditionalCompareObjectNotEqual(this["Action"], "M", TextCompare: false) && Operators.ConditionalCompareObjectNotEqual(this["Action"], "A", TextCompare: false) && string.IsNullOrWhiteSpace(Conversions.ToString(this["ActionData"])))
                {
                    if (Operators.ConditionalCompareObjectEqual(this["Action"], "O", TextCompare: false))
                    {
                        errorMessage = base.term.ConstructTerm(1795, "Mandatory", 0, ":BPA Platform (Orbis) Task");
                    }
                    else if (Operators.ConditionalCompareObjectEqual(this["Action"], "S", TextCompare: false) || Operators.ConditionalCompareObjectEqual(this["Action"], "T", TextCompare: false))
                    {
                        errorMessage = base.term.ConstructTerm(1795, "Mandatory", 0, ":Stored Procedure");
                    }
                    else if (Operators.ConditionalCompareObjectEqual(this["Action"], "W", TextCompare: false))
                    {
                        errorMessage = base.term.ConstructTerm(1795, "Mandatory", 421000, ":Easy WordMerge", 421008, "-Definition");
                    }
                    else if (Operators.ConditionalCompareObjectEqual(this["Action"], "N", TextCompare: false))
                    {
                        errorMessage = base.term.ConstructTerm(1795, "Mandatory", 0, ":n8n", 27055, "-Connection");
                    }
                    else
                    {
                        errorMessage = base.term.ConstructTerm(1795, "Mandatory", 10221, ":Action", 8515, "-Data");
                    }
                }
            }
            else if (Operators.CompareString(PropName, "ExecuteTable", TextCompare: false) == 0)
            {
                // ExecuteTable is checked only for action "T"; for any other action it passes even
                // when blank.
                if (Operators.ConditionalCompareObjectEqual(this["Action"], "T", TextCompare: false))
                {
                    if (string.IsNullOrWhiteSpace(Conversions.ToString(this["ExecuteTable"])))
                    {
                        errorMessage = base.term.ConstructTerm(1795, "Mandatory", 0, ":Tabel uitvoeren");
                    }
                    else
                    {
                        Exact.Core.Environment env = base.env;
                        TablesQueries tablesQueries = new TablesQueries(ref env);
                        // The field holds an XML-serialized list of table names; a null or empty
                        // list is treated the same as a blank field.
                        List<string> list = GarlaTor.General.Serializers.Xml2Object<List<string>>(Conversions.ToString(this["ExecuteTable"]));
                        if (list == null || list.Count == 0)
                        {
                            errorMessage = base.term.ConstructTerm(1795, "Mandatory", 0, ":Tabel uitvoeren");
                        }
                        else
                        {
                            // Tables are checked in list order and the first failure wins: a table
                            // that exists but fails TableIsEasyTable reports invalid (missing
                            // columns), and an unknown table reports not found with its name.
                            foreach (string item in list)
                            {
                                if (tablesQueries.TableExists(item))
                                {
                                    if (!tablesQueries.TableIsEasyTable(item))
                                    {
                                        errorMessage = base.term.ConstructTerm(20006, "Invalid", 0, ":Tabel uitvoeren", 0, base.term.ConstructTerm(20005, "Missing", 1253, "-Columns"));
                                        break;
                                    }
                                    continue;
                                }
                                errorMessage = base.term.ConstructTerm(11337, "Not found", 0, ":Tabel uitvoeren", 0, item);
                                break;
                            }
                        }
                    }
                }
            }
            else if (Operators.CompareString(PropName, "Connection", TextCompare: false) == 0)
            {
                return ValidateConnection(PropName);
            }
            // Any non-empty message means failure, and it overwrites an earlier message for the
            // same property so get_ValidationError returns the latest text.
            if (errorMessage.Length > 0)
            {
                if (ValidationErrors.ContainsKey(PropName))
                {
                    ValidationErrors[PropName] = errorMessage;
                }
                else
                {
                    ValidationErrors.Add(PropName, errorMessage);
                }
                result = false;
            }
            else
            {
                result = true;
            }
            return result;
        }

        private bool ValidateConnection(string PropName)
        {
            // A blank connection name is mandatory-missing and is rejected without querying
            // anything.
            if (string.IsNullOrWhiteSpace(Conversions.ToString(this[PropName])))
            {
                ValidationErrors[PropName] = base.term.ConstructTerm(1795, "Mandatory", 27055, ":Connection");
                return false;
            }
            try
            {
                Exact.Core.Environment env = base.env;
                // The name must match a connection known to ConnectionStringHelper for the current
                // environment; an unknown name stores an invalid-connection message.
                if (!new ConnectionStringHelper().ConnectionNameExists(ref env, Conversions.ToString(this[PropName])))
                {
                    ValidationErrors[PropName] = base.term.ConstructTerm(20006, "Invalid", 27055, ":Connection");
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Any exception during the lookup fails validation, but no message is stored for
                // the property.
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                return false;
            }
        }
    }
}
