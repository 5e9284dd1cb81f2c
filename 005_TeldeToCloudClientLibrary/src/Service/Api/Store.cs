/*
 * Client for the store endpoint. Each method sends its request object as JSON, or as a multipart
 * form, to a sub-path of the store base URI and reads the reply as BSON into a typed return
 * object. All stored values are serialized to BSON with the one serializer built in the
 * constructor. Batch reads and deletes check that the reply holds one result per request item.
 * SetBatch splits uploads into several requests by count and size, then joins their results in
 * input order.
 */
using System;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using System.Web;
using System.Collections.Generic;
using System.Net.Http;
using Newtonsoft.Json.Bson;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Json;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    class Store : TokenHttpApiBase
    {
        protected override Uri BaseUri
        {
            get
            {
                return new Uri("https://" + Naming.Host + "/Api/v5/Store");
            }
        }

        readonly JsonSerializerSettings _jsonSettings;
        readonly JsonSerializer _serializer;

        public JsonSerializer Serializer => _serializer;

        /// <summary>
        /// CreateDefault merges Json.NET's global default settings with the given ones, so the
        /// serializer for stored values can behave differently from one built from jsonSettings
        /// alone.
        /// </summary>
        public Store(JsonSerializerSettings jsonSettings)
        {
            _jsonSettings = jsonSettings;
            _serializer = JsonSerializer.CreateDefault(jsonSettings);
        }

        public CheckReturnInfo Check(CheckInfo info)
        {
            return RequestBlock(HttpMethod.Post, GetFullUrl("/Check"), (request) =>
            {
                SendJson(request, info);
                return GetBsonResponse<CheckReturnInfo>(request);
            }, NotFoundBehavior.ThrowException
            );
        }

        public GetAllReturnInfo GetAll(GetAllInfo info)
        {
            return RequestBlock(HttpMethod.Post, GetFullUrl("/GetAll"), (request) =>
            {
                SendJson(request, info);
                return GetBsonResponse<GetAllReturnInfo>(request);
            }, NotFoundBehavior.ThrowException
            );
        }

        public BatchReturnInfo<GetAllReturnInfo> GetAllBatch(BatchInfo<GetAllInfo> infos)
        {
            var ret = RequestBlock(HttpMethod.Post, GetFullUrl("/GetAllBatch"), (request) =>
            {
                SendJson(request, infos);
                return GetBsonResponse<BatchReturnInfo<GetAllReturnInfo>>(request);
            }, NotFoundBehavior.ThrowException
            );
            // Both sides are nullable counts. A null reply with a null Batch compares equal and
            // returns null without throwing. Any other difference, such as 3 requested and 2
            // returned, throws.
            if (ret?.BatchResults?.Count() != infos.Batch?.Count())
                throw new Exception("Batch result count mismatch.");
            return ret;
        }

        /// <summary>
        /// The storable is serialized once, before the request. The form carries the info object as
        /// JSON plus the BSON bytes as a file part named storable.
        /// </summary>
        public SetReturnInfo Set(SetInfo info, object storable)
        {
            #region Serialize

            var ms = new MemoryStream();
            using (var jsonWriter = new SafeBsonDataWriter(ms) { CloseOutput = false })
            {
                _serializer.Serialize(jsonWriter, storable);
                jsonWriter.Flush();
            }

            #endregion

            return RequestBlock(HttpMethod.Post, GetFullUrl("/Set"), (request) =>
            {
                SendFormMultipart(request, (setup) =>
                {
                    setup.AddJsonObject(info);
                    // Payloads over 20,000,000 bytes are not uploaded. An empty stream is attached
                    // in their place, so the form still has a storable part next to the info.
                    if (ms.Length <= 20000000L)
                    {
                        setup.AttachFile("storable", "storable.bson", ms);
                    }
                    else
                    {
                        setup.AttachFile("storable", "storable.bson", new MemoryStream(0));
                    }
                });

                return GetBsonResponse<SetReturnInfo>(request);
            }, NotFoundBehavior.ThrowException
            );
        }

        /// <summary>
        /// Both sequences must be in the same order and must be re-enumerable. They are walked
        /// again through Skip and Take, and again in the recursive call for whatever did not fit.
        /// </summary>
        public IEnumerable<SetReturnInfo> SetBatch(IEnumerable<SetInfo> infos, IEnumerable<object> storables)
        {
            IEnumerable<SetInfo> todoInfos = Enumerable.Empty<SetInfo>();
            IEnumerable<object> todoStorables = Enumerable.Empty<object>();

            var batchResult = RequestBlock(HttpMethod.Post, GetFullUrl("/SetBatch"), (request) =>
            {
                SendFormMultipart(request, (setup) =>
                {
                    var count = 0;
                    long cumulativeSize = 0;
                    foreach (var storable in storables)
                    {
                        var ms = new MemoryStream();
                        using (var jsonWriter = new SafeBsonDataWriter(ms) { CloseOutput = false })
                        {
                            _serializer.Serialize(jsonWriter, storable);
                            jsonWriter.Flush();
                        }

                        cumulativeSize += ms.Length;
                        // A request stops at 100 storables, or once the running size passes
                        // 10,000,000 bytes after at least one storable is attached. With three
                        // storables of 4,000,000 bytes each, the total reaches 12,000,000 on the
                        // third, so two are sent. The third, already serialized here, is
                        // serialized again in the next call.
                        if ((cumulativeSize > 10000000L && count > 0) ||
                            (count >= 100))
                        {
                            // Skip is deferred, so the remainder starts at index count and
                            // includes the storable that triggered the stop.
                            todoInfos = infos.Skip(count);
                            todoStorables = storables.Skip(count);
                            setup.AddJsonObject(new BatchInfo<SetInfo>()
                            {
                                Batch = infos.Take(count)
                            });
                            break;
                        }

                        // Within a batch, a single payload over 45,000,000 bytes is replaced by an
                        // empty stream. This keeps the part names storable0, storable1 and so on
                        // aligned with the info indexes.
                        if (ms.Length <= 45000000L)
                        {
                            setup.AttachFile(string.Format("storable{0}", count),
                                string.Format("storable{0}.bson", count), ms);
                        }
                        else
                        {
                            setup.AttachFile(string.Format("storable{0}", count),
                                string.Format("storable{0}.bson", count), new MemoryStream(0));
                        }

                        count++;
                    }

                    // An empty remainder means the loop ran to the end without stopping, so the
                    // JSON header lists every info.
                    if (!todoInfos.Any()) // This means we're done and we included all storables
                    {
                        setup.AddJsonObject(new BatchInfo<SetInfo>()
                        {
                            Batch = infos
                        });
                    }
                });

                return GetBsonResponse<BatchReturnInfo<SetReturnInfo>>(request).BatchResults;
            }, NotFoundBehavior.ThrowException);

            // The remainder is sent by a recursive call. Its results are appended after this
            // request's results, so output order matches input order.
            if (todoInfos.Any() && todoStorables.Any())
            {
                var remainingBatchResult = SetBatch(todoInfos, todoStorables);
                return batchResult.Concat(remainingBatchResult);
            }
            else
            {
                return batchResult;
            }
        }

        /// <summary>
        /// Uses the HTTP DELETE verb but still sends info as a JSON body, as DeleteAll does.
        /// </summary>
        public DeleteReturnInfo Delete(DeleteInfo info)
        {
            return RequestBlock(HttpMethod.Delete, GetFullUrl("/Delete"), (request) =>
                {
                    SendJson(request, info);
                    return GetBsonResponse<DeleteReturnInfo>(request);
                }, NotFoundBehavior.ThrowException
                );
        }

        public DeleteAllReturnInfo DeleteAll(DeleteAllInfo info)
        {
            return RequestBlock(HttpMethod.Delete, GetFullUrl("/DeleteAll"), (request) =>
                {
                    SendJson(request, info);
                    return GetBsonResponse<DeleteAllReturnInfo>(request);
                }, NotFoundBehavior.ThrowException
                );
        }

        public BatchReturnInfo<DeleteAllReturnInfo> DeleteAllBatch(BatchInfo<DeleteAllInfo> infos)
        {
            var ret = RequestBlock(HttpMethod.Delete, GetFullUrl("/DeleteAllBatch"), (request) =>
                {
                    SendJson(request, infos);
                    return GetBsonResponse<BatchReturnInfo<DeleteAllReturnInfo>>(request);
                }, NotFoundBehavior.ThrowException
                );
            // Same count check as GetAllBatch: the reply must hold one result per requested item.
            if (ret?.BatchResults?.Count() != infos.Batch?.Count())
                throw new Exception("Batch result count mismatch.");
            return ret;
        }

        public ThrottleReturnInfo Throttle(ThrottleInfo info)
        {
            return RequestBlock(HttpMethod.Post, GetFullUrl("/Throttle"), (request) =>
                {
                    SendJson(request, info);
                    return GetBsonResponse<ThrottleReturnInfo>(request);
                }, NotFoundBehavior.ThrowException
                );
        }
    }
}
