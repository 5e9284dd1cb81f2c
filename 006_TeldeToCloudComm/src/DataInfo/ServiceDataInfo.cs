/*
 * Tracks whether a service is still starting and the message of any start failure, raising
 * PropertyChanged so bound listeners can refresh.
 */
using System;
using System.ComponentModel;

namespace TeldeTo.Cloud.Comm.DataInfo;

public class ServiceDataInfo : INotifyPropertyChanged
{
    /// <summary>
    /// Starts true, so the state reads as starting until ServiceStart_Complete or
    /// ServiceStart_Failed ends it.
    /// </summary>
    private bool _isServiceStarting = true;
    private string _serviceStartError;

    public bool IsServiceStarting
    {
        get { return _isServiceStarting; }
        set
        {
            if (_isServiceStarting == value)
                return;

            _isServiceStarting = value;
            OnChanged();
        }
    }
    public string ServiceStartError
    {
        get { return _serviceStartError; }
        set
        {
            if (_serviceStartError == value)
                return;

            _serviceStartError = value;
            OnChanged();
        }
    }
    public void ServiceStart_Complete()
    {
        _isServiceStarting = false;
        _serviceStartError = null;
        OnChanged();
    }
    public void ServiceStart_Failed(Exception ex)
    {
        _isServiceStarting = false;
        _serviceStartError = ex.Message;
        OnChanged();
    }

    public event PropertyChangedEventHandler PropertyChanged;
    /// <summary>
    /// No property name is passed, which under the INotifyPropertyChanged convention tells
    /// listeners that every property may have changed.
    /// </summary>
    private void OnChanged(string propertyName = null) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
}
