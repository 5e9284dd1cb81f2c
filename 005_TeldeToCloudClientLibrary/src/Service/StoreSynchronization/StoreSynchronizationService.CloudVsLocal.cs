/*
 * Reconciles local store objects with their cloud counterparts under a synchronization rule.
 * SynchronizeMultiple splits a group into cloud-only, local-only and common keys. Cloud-only
 * objects are downloaded through SynchronizeSingleCloudToLocal. Local-only objects are uploaded or
 * handled by the rule's CloudNoLongerExistsBehavior. Common pairs go to SynchronizeCloudVsLocal,
 * which picks a direction from the cloud revision, group key and change id. Both single-object
 * paths write a CloudStoreSynchronizationInfo record into _cloudStoreSync, which later passes
 * compare against, and outcomes that need another pass throw RetrySynchronizationException.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization {
	using BelviRo.Disposable;
	using BelviRo.OmniStore;
	using TeldeTo.Cloud.ClientLibrary.Comm.Info.StoreSynchronization;
	using TeldeTo.Cloud.ClientLibrary.Extensions;
	using TeldeTo.Cloud.ClientLibrary.Service.Api;
	using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.Extensions;
	using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
	using System;
	using System.Collections.Generic;
	using System.Linq;

	public partial class StoreSynchronizationService : IDisposableSafe {
        /// <summary>
        /// Decides the direction for one local/cloud pair that shares a key; rule directions other
        /// than TwoWay and OneWayToCloud do nothing here.
        /// </summary>
        void SynchronizeCloudVsLocal(Api.Store cloudStore, SynchronizationRule rule, StorableWithMetadata local, Api.Info.Store.CloudStorableTypedInfo cloud) {
	        if (rule.SynchronizationDirection == SynchronizationDirections.TwoWay) {
		        //
		        // The cloud version is given more priority.
		        //
		        if (local.SynchronizationInfo?.CloudRevision != null) {
			        // A newer cloud revision or a changed group key means the cloud copy replaces
			        // the local one; for example, a recorded revision of 3 against a cloud
			        // revision of 5 downloads.
			        if (local.SynchronizationInfo.CloudRevision < cloud.CloudRevision ||
			            local.SynchronizationInfo.GroupKey != cloud.GroupKey) {
				        _trace.Verbose("Synchronizing cloud -> local (group key / cloud revision)");

				        SynchronizeSingleCloudToLocal(cloudStore, cloud, local);
			        } else {
				        // The recorded ChangeId is the one present at the last successful sync, so
				        // a difference means the local object was edited since then and is
				        // uploaded.
				        if (local.Storable.ChangeId != local.SynchronizationInfo.ChangeId) {
					        _trace.Verbose("Synchronizing local -> cloud (change id)");

					        SynchronizeSingleLocalToCloud(cloudStore, cloud, local);
				        }

				        //
				        // We might have some synchronization validity time left.
				        //
				        var syncInfo = _cloudStoreSync.Get(local.TypeName, local.CloudPersistentKey, local.CloudParentPersistentKey);
				        // Sets the expiry on whatever record Get returns after the optional
				        // upload: a ValidFor of ten minutes gives now plus ten minutes, and a null
				        // ValidFor clears the expiry.
				        syncInfo.ExpiresAtUtc = cloud.ValidFor == null ? (DateTime?)null : DateTime.UtcNow + cloud.ValidFor.Value;
			        }
		        } else {
			        // No recorded cloud revision means the two copies cannot be ordered, so the
			        // rule's conflict resolution decides; any other resolution value leaves both
			        // sides unchanged.
			        switch (rule.ConflictResolution) {
				        case SynchronizationConflictResolutions.CloudWins:
					        _trace.Verbose("Synchronizing cloud -> local (conflict resolution)");

					        SynchronizeSingleCloudToLocal(cloudStore, cloud, local);
					        break;
				        case SynchronizationConflictResolutions.LocalWins:
					        _trace.Verbose("Synchronizing local -> cloud (conflict resolution)");

					        // The existing cloud copy is deleted before the save so the local
					        // version replaces it.
					        SynchronizeSingleLocalToCloud(cloudStore, cloud, local, deleteCloudBeforeSave: true);
					        break;
			        }
		        }
	        } else if (rule.SynchronizationDirection == SynchronizationDirections.OneWayToCloud) {
                // One-way to the cloud never downloads; even a newer cloud revision or a different
                // group key results in the local object being uploaded over it.
                if (local.SynchronizationInfo != null) {
                    // A sync record without a cloud revision is treated the same as an outdated
                    // one.
                    if (local.SynchronizationInfo.CloudRevision == null ||
                        local.SynchronizationInfo.CloudRevision < cloud.CloudRevision ||
                        local.SynchronizationInfo.GroupKey != cloud.GroupKey) {
			            _trace.Verbose("Synchronizing local -> cloud (group key / cloud revision) (-> Cloud)");

                        SynchronizeSingleLocalToCloud(cloudStore, cloud, local);
                    } else if (local.Storable.ChangeId != local.SynchronizationInfo.ChangeId) {
			            _trace.Verbose("Synchronizing local -> cloud (change id) (-> Cloud)");

			            SynchronizeSingleLocalToCloud(cloudStore, cloud, local);
		            }
                } else {
                    // A local object with no sync record has never been uploaded, so it is pushed
                    // unconditionally.
                    _trace.Verbose("Synchronizing local -> cloud (never synced) (-> Cloud)");

                    SynchronizeSingleLocalToCloud(cloudStore, cloud, local);
                }
	        }
        }
	    /// <summary>
	    /// Uploads one local object with cloudStore.Set and maps the result to local actions; cloud
	    /// is null when the caller has no cloud entry for the key, and in that case no delete is
	    /// attempted.
	    /// </summary>
	    private void SynchronizeSingleLocalToCloud(Api.Store cloudStore, Api.Info.Store.CloudStorableTypedInfo cloud, StorableWithMetadata local, bool deleteCloudBeforeSave = false) {
		    if (string.IsNullOrWhiteSpace(local.CloudPersistentKey)) {
			    // A storable without a cloud key cannot be addressed in the cloud store, so the
			    // whole sync throws here instead of sending an unkeyed Set.
			    throw new Exception($"Storable {local.TypeName} has no Key.");
		    }

		    // A Guid.Empty ChangeId gets a fresh value before upload so the ChangeId stored in the
		    // sync record can later reveal local edits.
		    if (local.Storable.ChangeId == Guid.Empty) {
			    _trace.Warning("Storable {typeName} has no ChangeId, setting new.", local.TypeName);

			    local.Storable.ChangeId = Guid.NewGuid();
		    }

		    // The rule attribute on the storable's type is passed into every request info built
		    // below.
		    var rule = local.Storable.GetAttribute<CloudSynchronizationRuleAttribute>();

		    if (cloud != null) {
			    if (deleteCloudBeforeSave) {
				    var deleteInfo = new Api.Info.Store.DeleteInfo(rule) {
					    Type = cloud.Type,
					    Key = cloud.Key,
					    CloudRevision = cloud.CloudRevision,
					    GroupKey = cloud.GroupKey,
					    ParentKey = cloud.ParentKey,
				    };

				    var deleteResult = cloudStore.Delete(deleteInfo);
				    // The added-or-changed entry is cleared right after the Delete call, before
				    // its result is checked.
				    ClearAddedOrChangedSet(deleteInfo);

                    _trace.Information("Delete {type} from cloud (Result={result})", cloud.Type, deleteResult.Result);

				    // Any result other than Deleted aborts before the Set, so a failed delete
				    // never leads to a save on top of the old cloud copy.
				    if (deleteResult.Result != Api.Info.Store.DeleteReturnInfo.DeleteResults.Deleted) {
					    _trace.Warning("Expected to delete type {cloud.Type}, Key={cloud.Key} in the cloud store, but it was not deleted", cloud.Type, cloud.Key);

					    throw new RetrySynchronizationException($"Expected to delete type {cloud.Type}, Key={cloud.Key} in the cloud store, but it was not deleted", deleteGroupOnRetry: false);
				    }
			    }
		    }

		    // Revision and group key come from the last sync record and are null for an object
		    // that was never synced.
		    var setInfo = new Api.Info.Store.SetInfo(rule) {
			    Type = local.TypeName,
			    Key = local.CloudPersistentKey,
			    CloudRevision = local.SynchronizationInfo?.CloudRevision,
			    GroupKey = local.SynchronizationInfo?.GroupKey,
			    ParentKey = local.CloudParentPersistentKey,
                CloudObjectId = local.Storable.GetCloudObjectId(local.CloudParentPersistentKey),
            };

		    var setResult = cloudStore.Set(setInfo, local.Storable);

            _trace.Information("Set {typeName} on cloud (Result={result})", local.TypeName, setResult.Result);

		    // When the cloud reports the object gone, the sync record is dropped first, then the
		    // rule decides what happens to the local copy.
		    if (setResult.Result == Api.Info.Store.SetResults.NoLongerExists) {
			    _cloudStoreSync.Clear(local.Storable, local.CloudParentPersistentKey);
				
			    switch (rule.CloudNoLongerExistsBehavior) {
					case CloudNoLongerExistsBehaviors.RemoveLocal:
						_trace.Verbose("Removing {typeName} from local (no longer exists in the cloud)", local.TypeName);

						Main.Store.Remove(local.Storable);

						break;
					case CloudNoLongerExistsBehaviors.ReplaceLocalWithDefault:
						_trace.Verbose("Replacing {typeName} on local with default (no longer exists in the cloud)", local.TypeName);

						// A fresh instance of the storable's type takes the place of the local
						// object.
						var defaultCloudStorable = (ICloudStorable)Activator.CreateInstance(local.CreateType());

                        // The exchange and SetDefaults both run inside the scope from
                        // UsingForceChangeTracking; SetDefaults runs after the exchange, so it
                        // acts on the instance already placed in the store.
                        using (UsingForceChangeTracking()) {
                            Main.Store.Exchange(local.Storable, defaultCloudStorable);
                            
                            if(defaultCloudStorable is ISetDefaults csd) {
                                csd.SetDefaults(Main.Store);
                            }
                        }
                        
                        break;
					case CloudNoLongerExistsBehaviors.KeepLocal:
						_trace.Verbose("Keeping {typeName} on local (no longer exists in the cloud)", local.TypeName);

						// The local object stays, its added-or-changed entry is cleared, and it is
						// then exchanged with itself inside the forced change tracking scope.
						ClearAddedOrChangedSet(local.TypeName, local.CloudParentPersistentKey, local.CloudPersistentKey);

                        using (UsingForceChangeTracking()) {
                            Main.Store.Exchange(local.Storable, local.Storable);
                        }

                        break;
				}
		    } else if (setResult.Result == Api.Info.Store.SetResults.BetterAvailable) {
			    // BetterAvailable and ReadOnly both drop the sync record and request a retry
			    // without changing the local object.
			    _cloudStoreSync.Clear(local.Storable, local.CloudParentPersistentKey);

                _trace.Warning("Expected to set type {typeName}, Key={key} in the cloud store, but it was not saved.", local.TypeName, local.CloudPersistentKey);

			    throw new RetrySynchronizationException($"Expected to set type {local.TypeName}, Key={local.CloudPersistentKey} in the cloud store, but it was not saved.", deleteGroupOnRetry: false);
            } else if (setResult.Result == Api.Info.Store.SetResults.ReadOnly) {
                _cloudStoreSync.Clear(local.Storable, local.CloudParentPersistentKey);

                _trace.Warning("Expected to set type {typeName}, Key={key} in the cloud store, but it is read-only.", local.TypeName, local.CloudPersistentKey);

                throw new RetrySynchronizationException($"Expected to set type {local.TypeName}, Key={local.CloudPersistentKey} in the cloud store, but it is read-only.", deleteGroupOnRetry: false);
            }
		    else if (Api.Info.Store.SetResults.Saved == setResult.Result) {
			    var syncInfo = new CloudStoreSynchronizationInfo {
				    Type = setResult.Type,
				    Key = setResult.CloudStorable.Key,
				    ParentKey = setResult.CloudStorable.ParentKey,
				    CloudRevision = setResult.CloudStorable.CloudRevision ?? 1,
				    GroupKey = setResult.CloudStorable.GroupKey,
				    ExpiresAtUtc = setResult.ValidFor == null ? (DateTime?)null : DateTime.UtcNow + setResult.ValidFor.Value,
				    ChangeId = local.Storable.ChangeId,
			    };

			    _cloudStoreSync.Set(syncInfo, local.Storable, local.CloudParentPersistentKey);

                // If a tracked store change exists for this object, its SyncInfo is replaced under
                // the change tracking lock so it points at the new record.
                lock (_changeTrackingLock) {
                    if (_storeChanges.TryGetValue(local.StoreObjectId, out var change)) {
                        change.SyncInfo = syncInfo;
                    }
                }
                IncrementSynchronizedToCloudCount();
			}
		    else if (Api.Info.Store.SetResults.NoStorable == setResult.Result) {
                // NoStorable is logged as too large and skipped; no sync record is written and no
                // retry is requested.
                _trace.Warning("Set {typeName} on cloud too large. Skipped.", local.TypeName);
            } else {
                // Any other result is treated as a failed save and requests a retry.
                _trace.Warning("Expected to set type {typeName}, Key={key} in the cloud store, but it was not saved.", local.TypeName, local.CloudPersistentKey);

                throw new RetrySynchronizationException($"Expected to set type {local.TypeName}, Key={local.CloudPersistentKey} in the cloud store, but it was not saved.", deleteGroupOnRetry: false);
            }
	    }
        /// <summary>
        /// Downloads one cloud object into the local store, replacing the existing local object or
        /// adding a new one, then records the sync state; it returns without a record if the object
        /// cannot be built or its parent cannot be found.
        /// </summary>
        void SynchronizeSingleCloudToLocal(Api.Store cloudStore, Api.Info.Store.CloudStorableTypedInfo cloud, StorableWithMetadata local) {
	        var cloudStorable = GetCloudStorable(cloudStore, cloud);
	        if (cloudStorable == null) {
		        _trace.Warning("Cannot synchronize Cloud ({type}) -> Local. Unable to instantiate cloud storable.", cloud.Type);
		        return;
	        }

	        if (local != null) {
		        //
		        // Update the local version from the cloud.
		        //
		        _trace.Information("Exchange {typeName} on local Store (CloudRevision={cloudRevision})", local.TypeName, cloud.CloudRevision);

		        // An existing local object is swapped for the downloaded instance in place.
		        Main.Store.Exchange(local.Storable, cloudStorable);
	        } else {
		        if (cloud.ParentKey != null) {
			        //
			        // Check whether we have the parent or not.
			        //
			        _trace.Information("Add {key} -> {type} to local Store (CloudRevision={cloudRevision})", cloud.ParentKey, cloud.Type, cloud.CloudRevision);

			        // A child needs its parent's local key; if the cloud parent key cannot be
			        // mapped, the child is skipped and no sync record is written.
			        var cloudParentLocalPersistentKey = cloudStorable.GetParentLocalPersistentKeyFromCloudPersistentKey(cloud.ParentKey);
			        if (cloudParentLocalPersistentKey == null) {
				        _trace.Warning("Cannot synchronize Cloud ({type}) -> Local. Unable to find local parent key for cloud parent key {cloudParentKey}.", cloud.Type, cloud.ParentKey);
				        return;
			        }

			        Main.Store.AddPersistent(cloudStorable, cloudParentLocalPersistentKey);
		        } else {
			        //
			        // Downloaded root object, add.
			        //
			        _trace.Information("Add [root] -> {type} to local Store (CloudRevision={cloudRevision})", cloud.Type, cloud.CloudRevision);

			        // Without a parent key, the object is added as a root object.
			        Main.Store.AddPersistent<ICloudStorable>(cloudStorable);
		        }
	        }

	        //
	        // Store the synchronization information about the store object.
	        //
	        var syncInfo = new CloudStoreSynchronizationInfo {
		        Type = cloud.Type,
		        Key = cloud.Key,
		        ParentKey = cloud.ParentKey,
		        CloudRevision = cloud.CloudRevision ?? 1,
		        GroupKey = cloud.GroupKey,
		        ExpiresAtUtc = cloud.ValidFor == null ? (DateTime?)null : DateTime.UtcNow + cloud.ValidFor.Value,
                ChangeId = cloudStorable.ChangeId,
            };

	        _cloudStoreSync.Set(syncInfo, cloud.Type, cloud.Key, cloud.ParentKey);
            IncrementSynchronizedFromCloudCount(); 
        }

	    /// <summary>
	    /// Uses the type name carried by the typed info itself.
	    /// </summary>
	    ICloudStorable GetCloudStorable(Api.Store cloudStore, Api.Info.Store.CloudStorableTypedInfo cloudStorable) {
		    return GetCloudStorable(cloudStore, cloudStorable, cloudStorable.Type);
	    }

	    /// <summary>
	    /// Builds the object from its payload; it returns null when the type name does not resolve
	    /// or deserialization throws, and throws a retry only when the Check call fails.
	    /// </summary>
	    ICloudStorable GetCloudStorable(Api.Store cloudStore, Api.Info.Store.CloudStorableInfo cloudStorable, string cloudStorableTypeName) {
		    var type = Type.GetType(cloudStorableTypeName);
		    if (type == null) {
			    return null;
		    }

		    ICloudStorable result;

		    // If the listing already carries the serialized object, it is deserialized directly
		    // without a server call.
		    if (cloudStorable.HasStorable()) {
			    try {
				    result = cloudStorable.GetStorable(type, JsonSerializerSettings) as ICloudStorable;
			    } catch (Exception ex) {
                    _trace.Warning(ex, "Unable to instantiate cloud storable Type={cloudStorableTypeName}.", cloudStorableTypeName);
				    result = null;
			    }
		    } else {
			    var rule = type.GetAttribute<CloudSynchronizationRuleAttribute>();

                var checkInfo = new Api.Info.Store.CheckInfo(rule) {
				    Type = cloudStorableTypeName,
				    GroupKey = cloudStorable.GroupKey,
				    Key = cloudStorable.Key,
				    ParentKey = cloudStorable.ParentKey,
			    };

                // Without a payload, a Check call fetches the serialized object; only FoundBetter
                // is accepted, and every other result requests a retry.
                var checkResult = cloudStore.Check(checkInfo);

                _trace.Information("Got storable {cloudStorableTypeName} from cloud (CheckResult={checkResult}, ValidFor={validFor})", cloudStorableTypeName, checkResult.Result, checkResult.ValidFor);

                if (checkResult.Result != Api.Info.Store.CheckReturnInfo.CheckResults.FoundBetter) {
				    _trace.Warning("Expected to find type {cloudStorableTypeName} on Check with Key={key} in the cloud store, but is was not found ({result}).", cloudStorableTypeName, cloudStorable.Key, checkResult.Result);

				    throw new RetrySynchronizationException($"Expected to find type {cloudStorableTypeName} on Check with Key={cloudStorable.Key} in the cloud store, but is was not found ({checkResult.Result}).", deleteGroupOnRetry: false);
			    }

			    // The fetched JSON and BSON are copied into the passed-in info, so the caller's
			    // info now carries the payload.
			    cloudStorable.StorableJson = checkResult.CloudStorable.StorableJson;
			    cloudStorable.StorableBson = checkResult.CloudStorable.StorableBson;

			    try {
				    result = cloudStorable.GetStorable(type, JsonSerializerSettings) as ICloudStorable;
			    } catch (Exception ex) {
                    _trace.Warning(ex, "Unable to instantiate cloud storable Type={typeName}.", cloudStorableTypeName);

				    result = null;
			    }
		    }

		    return result;
	    }
        /// <summary>
        /// Reconciles a whole group: local duplicates are removed first, then keys are split into
        /// cloud-only, local-only and common sets and each set is processed in that order.
        /// </summary>
        void SynchronizeMultiple(Api.Store cloudStore, SynchronizationRule rule, CloudLocalStorableGroup g, Action periodicAction = null) {
            // Duplicates:
            var duplicates = g.Local.GroupBy(s => s.CloudPersistentKey).Where(g2 => g2.Count() > 1).ToArray();
            // Within each group of local objects sharing a key, the first is kept and the rest are
            // removed; for example, three locals with key A lose two.
            foreach (var keyGroup in duplicates) {
                foreach (var s in keyGroup.Skip(1)) {
                    _trace.Warning("Duplicate local storables found with the same keys while performing MULTIPLE synchronization of '{cloudParentPersistentKey}' -> '{cloudPersistentKey}'. Removing duplicated. (StoreObjectId={storeObjectId})", s.CloudParentPersistentKey, s.CloudPersistentKey, s.StoreObjectId);

                    Main.Store.Remove(s.Storable);
                }
            }
            // After any removal, a retry is requested so the partitioning runs again on the
            // corrected store.
            if (duplicates.Any()) {
                throw new RetrySynchronizationException("Duplicate local keys found on MULTIPLE synchronization. Corrected and retrying.", deleteGroupOnRetry: false);
            }

            // Hash sets make each membership test below constant time instead of scanning the
            // other list.
            var localKeys = new HashSet<string>(g.Local.Select(l => l.CloudPersistentKey));
            var cloudKeys = new HashSet<string>(g.Cloud.Select(c => c.Key));

            var notPartOfLocal = g.Cloud.Where(c => !localKeys.Contains(c.Key)).ToArray();
            var notPartOfCloud = g.Local.Where(l => !cloudKeys.Contains(l.CloudPersistentKey)).ToArray();

            // Common pairs are matched by cloud key against the local CloudPersistentKey; a key
            // present on both sides appears exactly once here because local duplicates were
            // already rejected.
            var commonToBoth = g.Cloud.Except(notPartOfLocal).Join(g.Local.Except(notPartOfCloud), cs => cs.Key, sm => sm.CloudPersistentKey, (cloud, local) => new { Cloud = cloud, Local = local }).ToArray();

            // Cloud-only objects are downloaded only for two-way rules; under other directions
            // they are left untouched.
            if (SynchronizationDirections.TwoWay == rule.SynchronizationDirection) {
                if (notPartOfLocal.Any()) {
                    _trace.Verbose("Synchronizing {length} cloud -> local (based on Key)", notPartOfLocal.Length);
                }

                foreach (var cloud in notPartOfLocal) {
                    SynchronizeSingleCloudToLocal(cloudStore, cloud, null);
                    // periodicAction runs after each processed item in all three loops.
                    periodicAction?.Invoke();
                }
            }

            if (notPartOfCloud.Any()) {
                _trace.Verbose("Synchronizing {length} local -> cloud (based on Key)", notPartOfCloud.Length);
            }

            foreach (var local in notPartOfCloud) {
                // A local-only object with no sync record is uploaded as new; one that has a
                // record was synced before and is now missing from the cloud, so the
                // no-longer-exists behavior applies regardless of direction.
                if (local.SynchronizationInfo == null) {
                    //
                    // If we don't have any synchronization information, then we must
                    // assume that we need to synchronize the storable to the cloud.
                    //
                    SynchronizeSingleLocalToCloud(cloudStore, null, local);
                } else {
                    // The stale sync record is removed before the local object is removed,
                    // replaced or kept.
                    _cloudStoreSync.Clear(local.Storable, local.CloudParentPersistentKey);

                    switch (rule.CloudNoLongerExistsBehavior) {
						case CloudNoLongerExistsBehaviors.RemoveLocal:
							_trace.Verbose("Removing {typeName} from local (no longer exists in the cloud)", local.TypeName);

							Main.Store.Remove(local.Storable);
							break;
						case CloudNoLongerExistsBehaviors.ReplaceLocalWithDefault:
							_trace.Verbose("Replacing {typeName} on local with default (no longer exists in the cloud)", local.TypeName);

							// As in the upload path, a default instance of the same type replaces
							// the local object and gets its defaults after the exchange.
							var defaultCloudStorable = (ICloudStorable)Activator.CreateInstance(local.CreateType());

                            using (UsingForceChangeTracking()) {
                                Main.Store.Exchange(local.Storable, defaultCloudStorable);

                                if(defaultCloudStorable is ISetDefaults csd) {
                                    csd.SetDefaults(Main.Store);
                                }
                            }

							break;
                        case CloudNoLongerExistsBehaviors.KeepLocal:
                            _trace.Verbose("Keeping {typeName} on local (no longer exists in the cloud)", local.TypeName);

                            // Keeping the local object clears its added-or-changed entry and
                            // exchanges it with itself inside the forced change tracking scope.
                            ClearAddedOrChangedSet(local.TypeName, local.CloudParentPersistentKey, local.CloudPersistentKey);

							using (UsingForceChangeTracking()) {
                                Main.Store.Exchange(local.Storable, local.Storable);
                            }

							break;
					}
				}

                periodicAction?.Invoke();
            }

            if (commonToBoth.Any()) {
                _trace.Verbose("Synchronizing {count} local VS cloud (based on Key)", commonToBoth.Length);
            }

            // Each pair present on both sides is handed to SynchronizeCloudVsLocal, which decides
            // the direction for that pair.
            foreach (var keyAndLocal in commonToBoth) {
                SynchronizeCloudVsLocal(cloudStore, rule, keyAndLocal.Local, keyAndLocal.Cloud);

                periodicAction?.Invoke();
            }
        }
    }
}
