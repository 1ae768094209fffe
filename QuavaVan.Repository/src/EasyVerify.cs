/*
 * Adapts a repository record's property traffic into a call to QuavaVan.General.EasyVerify after
 * the record has been written. The host pushes values in through set_Value and flags changes
 * through set_Dirty; values whose names start with "Prev_" are also kept in a separate
 * previous-values map, and get_Default serves each Prev_ property from the current value of its
 * unprefixed name. Process then runs Validate only when the solution is enabled and a relation
 * name is set. Validate resolves page information for that relation and hands the key, the dirty
 * flags and the previous values to Verify in after-write mode.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Exact.Common;
using Exact.Repository;
using QuavaVan.General;
using QuavaVan.General.Models;
using QuavaVan.General.Queries;

namespace QuavaVan.Repository
{
    public class EasyVerify : ERCBase, IErcProcess, IErcProp, IErcPropDirty, IErcDefault
    {
        /// <summary>
        /// Filled only when set_Value receives the exact, case-sensitive name "KeyValue", and
        /// passed to Verify as the record key.
        /// </summary>
        private object KeyValue;

        /// <summary>
        /// Dirty flags by property name; set_Dirty never adds "KeyValue" here, so only real record
        /// properties reach Verify as changed.
        /// </summary>
        private Dictionary<string, bool> DirtyProps;

        private Dictionary<string, object> Props;

        /// <summary>
        /// Only holds "Prev_"-prefixed names; these entries are also written to Props, so a Prev_
        /// value lives in both maps.
        /// </summary>
        private Dictionary<string, object> Prev_Props;

        public EasyVerify()
        {
            DirtyProps = new Dictionary<string, bool>();
            Props = new Dictionary<string, object>();
            Prev_Props = new Dictionary<string, object>();
        }

        public object get_Value(string PropName)
        {
            // A Prev_ name missing from Prev_Props still falls through to Props, and an unknown
            // name yields null rather than throwing.
            if (PropName.StartsWith("Prev_") && Prev_Props.ContainsKey(PropName))
            {
                return Prev_Props[PropName];
            }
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

            // There is no else here on purpose in effect: a Prev_ value is stored in Prev_Props
            // and then also in Props below.
            if (PropName.StartsWith("Prev_"))
            {
                if (Prev_Props.ContainsKey(PropName))
                {
                    Prev_Props[PropName] = RuntimeHelpers.GetObjectValue(value);
                }
                else
                {
                    Prev_Props.Add(PropName, RuntimeHelpers.GetObjectValue(value));
                }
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

        public object get_Default(string PropName)
        {
            // Strips the five-character "Prev_" prefix so the default for "Prev_Status" is the
            // current "Status" value read through the class indexer; all other names get no
            // default.
            if (PropName.StartsWith("Prev_"))
            {
                string propName = PropName.Substring(5);
                return this[propName];
            }
            return null;
        }

        public void Process(EREditMode EditMode)
        {
            Exact.Core.Environment env = base.env;
            // Validation is skipped entirely when Settings reports the solution disabled or when
            // no relation name has been assigned, since page lookup needs that name.
            if (!Settings.SolutionDisabled(ref env) && !string.IsNullOrWhiteSpace(m_relationValue))
            {
                Validate(EditMode);
            }
        }

        private void Validate(EREditMode EditMode)
        {
            TriState isoAssociateExists = TriState.UseDefault;
            // The associate flag is only decided for the "Associates" relation (case-insensitive);
            // e.g. a blank PersonID gives False, "P01" gives True, and other relations leave
            // UseDefault.
            if (string.Compare(m_relationValue, "Associates", ignoreCase: true) == 0)
            {
                if (string.IsNullOrWhiteSpace(Conversions.ToString(this["PersonID"])))
                {
                    isoAssociateExists = TriState.False;
                }
                else
                {
                    isoAssociateExists = TriState.True;
                }
            }
            Exact.Core.Environment env = base.env;
            PageInfo pageInfoByBusinessComponent = new PageInfoQueries(ref env).GetPageInfoByBusinessComponent(m_relationValue, isoAssociateExists);
            // Without page information for the relation nothing is verified and the call ends
            // silently.
            if (pageInfoByBusinessComponent != null)
            {
                TriState repositoryIsNew;
                // Only the add-new edit mode counts as a new record; every other mode reports an
                // existing one.
                if (EditMode == EREditMode.emAddNew)
                {
                    repositoryIsNew = TriState.True;
                }
                else
                {
                    repositoryIsNew = TriState.False;
                }
                env = base.env;
                QuavaVan.General.EasyVerify easyVerify = new QuavaVan.General.EasyVerify(ref env);
                QuavaVan.General.EasyVerify.VerifySettings verifySettings = new QuavaVan.General.EasyVerify.VerifySettings();
                verifySettings.PageInfo = pageInfoByBusinessComponent;
                verifySettings.KeyValue = RuntimeHelpers.GetObjectValue(KeyValue);
                // The same dictionary instances are handed over, so Verify sees every flag and
                // previous value collected so far.
                verifySettings.DirtyProps = DirtyProps;
                verifySettings.VerifyMode = QuavaVan.General.EasyVerify.Modes.afterwrite;
                verifySettings.RepositoryIsNew = repositoryIsNew;
                verifySettings.PreviousValuesProps = Prev_Props;
                easyVerify.Verify(ref verifySettings);
            }
        }

    }
}
