/*
 * Holds the synchronization configuration: per-type rules registered through a fluent setup
 * interface, plus a list of temporary types. When no rule is registered for a type, lookups build
 * one from the type's CloudSynchronizationRuleAttribute or from the default rule. All reads and
 * writes of the rule dictionary and the temporary list go through one lock. Force-sync and
 * force-remove requests go to the global synchronization service when it is started, with
 * fallbacks when it is not.
 */
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using BelviRo.Disposable;
using BelviRo.OmniStore;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
    class Settings : ISettingsSetup
    {
        /// <summary>
        /// Guards both collections below; the setup methods take it again inside Add, which works
        /// because Monitor locks are reentrant.
        /// </summary>
        object _lock = new object();
        Dictionary<Type, SynchronizationRule> _rules = new Dictionary<Type, SynchronizationRule>();
        List<Type> _temporaryTypes = new List<Type>();

        internal SynchronizationRule GetRule<T>() where T : ICloudStorable
        {
            lock (_lock)
            {
                SynchronizationRule rule;
                // A registered rule wins over any attribute on the type.
                if (_rules.TryGetValue(typeof(T), out rule))
                    return rule;

                var attribute = typeof(T).GetAttributes<CloudSynchronizationRuleAttribute>().FirstOrDefault();
                if (attribute != null)
                {
                    // The fallback rule is returned but never stored in _rules, so each call
                    // builds a new instance and a later Add for this type still succeeds.
                    var newRule = SynchronizationRule.From(attribute);
                    newRule.ObjectType = typeof(T);
                    return newRule;
                }
                else
                {
                    var newRule = SynchronizationRule.From(SynchronizationRule.Default);
                    newRule.ObjectType = typeof(T);
                    return newRule;
                }
            }
        }

        /// <summary>
        /// Same lookup as GetRule&lt;T&gt; for a runtime Type; a change to either method should be
        /// made in both.
        /// </summary>
        internal SynchronizationRule GetRule(Type objectType)
        {
            lock (_lock)
            {
                SynchronizationRule rule;
                if (_rules.TryGetValue(objectType, out rule))
                    return rule;

                var attribute = objectType.GetAttributes<CloudSynchronizationRuleAttribute>().FirstOrDefault();
                if (attribute != null)
                {
                    var newRule = SynchronizationRule.From(attribute);
                    newRule.ObjectType = objectType;
                    return newRule;
                }
                else
                {
                    var newRule = SynchronizationRule.From(SynchronizationRule.Default);
                    newRule.ObjectType = objectType;
                    return newRule;
                }
            }
        }

        internal IEnumerable<Type> EnumerateTemporaryTypes()
        {
            lock (_lock)
                return _temporaryTypes.ToArray();
        }

        public ISettingsSetup AddSingle<T>(SynchronizationConflictResolutions? conflictResolution = null)
        {
            lock (_lock)
            {
                return Add(new SynchronizationRule()
                {
                    ObjectType = typeof(T),
                    ConflictResolution = conflictResolution.GetValueOrDefault(),
                    SynchronizationType = SynchronizationTypes.Single
                });
            }
        }

        public ISettingsSetup AddMultiple<T>(SynchronizationConflictResolutions? conflictResolution = null)
        {
            lock (_lock)
            {
                return Add(new SynchronizationRule()
                {
                    ObjectType = typeof(T),
                    SynchronizationType = SynchronizationTypes.Multiple,
                    ConflictResolution = conflictResolution.GetValueOrDefault()
                });
            }
        }

        public ISettingsSetup Add(SynchronizationRule rule)
        {
            lock (_lock)
            {
                // Both checks run before the insert, so a rejected rule leaves the dictionary
                // unchanged.
                if (rule.ObjectType == null)
                    throw new ArgumentException("Rule must contain ObjectType.");

                if (_rules.ContainsKey(rule.ObjectType))
                    throw new ArgumentException($"Rule for {rule.ObjectType} already exists.");

                _rules.Add(rule.ObjectType, rule);
                // Returning this lets registrations be chained.
                return this;
            }
        }


        public ISettingsSetup AddTemporaryType(Type temporaryType)
        {
            lock (_lock)
            {
                // Adding the same type twice is ignored rather than rejected, unlike Add.
                if (!_temporaryTypes.Contains(temporaryType))
                    _temporaryTypes.Add(temporaryType);
            }
            return this;
        }

        public void ForceSynchronize(IStorable storable)
        {
            // A started service syncs at once; an enabled but not started service only marks the
            // object's sync as expired together with its parent. A disabled service, or a storable
            // that is not ICloudStorable, gets nothing.
            if (Main.StoreSynchronizationService?.IsStarted == true)
            {
                Main.StoreSynchronizationService.ForceSynchronize(storable);
            }
            else if (Main.StoreSynchronizationService?.IsEnabled == true)
            {
                if (storable is ICloudStorable cloudStorable)
                    CloudStoreSynchronizationLookup.SetExpiredSync(cloudStorable, Main.Store.GetParent(cloudStorable) as ICloudStorable);
            }
        }

        public IDisposable UsingForceRemoveFromCloud()
        {
            // When the service is not started, a do-nothing disposable is returned, so callers can
            // always wrap the work in a using block.
            if (Main.StoreSynchronizationService?.IsStarted == true)
                return Main.StoreSynchronizationService.UsingForceRemoveFromCloud();
            else
                return new DisposableContext(() =>
                {
                }, synchronous: true);
        }
    }
}
