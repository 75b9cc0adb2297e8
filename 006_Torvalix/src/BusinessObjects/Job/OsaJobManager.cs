/*
 * Keeps one process-wide table of jobs keyed by the device's job id, guarded by a lock on the
 * dictionary so concurrent requests can add, find and remove jobs; OsaJob.Create registers each
 * job once the device has given it an id. Also defines the exception job operations throw, which
 * carries the failing job.
 */
namespace Torvalix.BusinessObjects.Job
{
using System;
using System.Collections.Generic;

/// <summary>
/// The jobs the application knows, by the device's job id.
/// </summary>
public class OsaJobManager
{
    /// <summary>
    /// Created once when the type loads; GetJobManager hands every caller this same table.
    /// </summary>
    private static readonly OsaJobManager _manager = new OsaJobManager();

    private Dictionary<string, OsaJob> _jobs = new Dictionary<string, OsaJob>();

    private OsaJobManager()
    {
    }

    public static OsaJobManager GetJobManager()
    {
        return _manager;
    }

    /// <summary>
    /// The job with an id, or null.
    /// </summary>
    public OsaJob GetJobById(string jobId)
    {
        OsaJob job = null;
        lock (_jobs)
        {
            if (jobId != null)
            {
                _jobs.TryGetValue(jobId, out job);
            }
        }
        return job;
    }

    public void AddJob(OsaJob job)
    {
        if (job == null || job.JobId == null)
        {
            throw new OsaJobException(job, Resource.ResourceManager["Exception.Job.Invalid"]);
        }
        lock (_jobs)
        {
            // Indexer assignment replaces any entry with the same id instead of throwing, so the
            // last job added for an id wins.
            _jobs[job.JobId] = job;
        }
    }

    public void RemoveJob(OsaJob job)
    {
        lock (_jobs)
        {
            // Removes only when the stored entry is this very job, so a stale job sharing an id
            // cannot evict a newer one.
            if (job.JobId != null && _jobs.ContainsKey(job.JobId) && _jobs[job.JobId] == job)
            {
                _jobs.Remove(job.JobId);
            }
        }
    }

    /// <summary>
    /// Forgets the jobs of a session.
    /// </summary>
    public void Clear(OsaSessionState session)
    {
        lock (_jobs)
        {
            // Loops over a copy of the values because removing from the dictionary while
            // enumerating it directly would throw.
            foreach (OsaJob job in new List<OsaJob>(_jobs.Values))
            {
                if (job.Session == session)
                {
                    _jobs.Remove(job.JobId);
                }
            }
        }
    }
}

[Serializable]
public class OsaJobException : ApplicationException
{
    /// <summary>
    /// The job is left out of serialization, so Job is null on an exception rebuilt from serialized
    /// data.
    /// </summary>
    [NonSerialized]
    private OsaJob _job;

    public OsaJobException(OsaJob job, string message)
        : base(message)
    {
        _job = job;
    }

    public OsaJobException(OsaJob job, string message, Exception ex)
        : base(message, ex)
    {
        _job = job;
    }

    protected OsaJobException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
        : base(info, context) { }

    public OsaJob Job
    {
        get { return _job; }
    }
}
}
