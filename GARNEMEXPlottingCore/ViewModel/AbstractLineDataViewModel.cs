/*
 * Wraps one ILineData and keeps a data series, a renderable series and a legend built from it
 * through ChartRendererService. Assigning LineData, or any change notification from it apart from
 * names in IgnoredEvents, triggers Rebuild. Rebuild makes a new data series, updates or replaces
 * the renderable series, then refreshes the legend. The constructor assigns the data, so a first
 * Rebuild runs during construction.
 */
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.Services;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace GARNEMEX.Plotting.Core.ViewModel
{
	public abstract class AbstractLineDataViewModel<TDataSeries, TRenderableSeries> : BaseViewModel
	{
		#region Fields
		private TRenderableSeries _renderSeries;
		private ILineData _lineData;
		private LegendViewModel _legendViewModel;
		#endregion

		#region Properties
		public ILineData LineData
		{
			get
			{
				return _lineData;
			}
			set
			{
				// Assigning the same instance does nothing; otherwise the handler moves from the
				// old data to the new one through the weak-event manager, where an empty property
				// name subscribes to every property change, and Rebuild runs even when the new
				// value is null.
				if (value != _lineData)
				{
					if (_lineData != null)
					{
						PropertyChangedEventManager.RemoveHandler(_lineData, LinePropertyChanged, String.Empty);
					}
					if (value != null)
					{
						PropertyChangedEventManager.AddHandler(value, LinePropertyChanged, String.Empty);
					}
					_lineData = value;
					Rebuild();
				}
			}
		}

		public TDataSeries DataSeries { get; private set; }
		public LegendViewModel LegendViewModel
		{
			get { return _legendViewModel; }
			protected set { _legendViewModel = value; NotifyPropertyChanged("LegendViewModel"); }
		}
		public TRenderableSeries RenderSeries
		{
			get
			{
				return _renderSeries;

			}
			private set
			{
				_renderSeries = value;
				NotifyPropertyChanged("RenderSeries");
			}
		}
		protected abstract List<string> IgnoredEvents { get; }

		#endregion

		#region Constructor

		protected AbstractLineDataViewModel(ILineData data)
		{
			LineData = data;
		}
		#endregion

		#region Events
		private void LinePropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Changes not ignored are re-raised under the same property name before the series are
			// rebuilt.
			if (IgnoredEvents.Contains(e.PropertyName)) { return; }
			NotifyPropertyChanged(e.PropertyName);
			Rebuild();
		}
		#endregion

		#region Methods
		public void UpdateRendererSeries()
		{
			Rebuild();
		}

		protected virtual void Rebuild()
		{
			DataSeries = ChartRendererService<TDataSeries, TRenderableSeries>.BuildDataSeries(LineData);
			// An existing render series is updated in place when the service reports it can be;
			// otherwise a new one replaces it, and the RenderSeries setter raises a change
			// notification.
			if (RenderSeries != null)
			{
				if (ChartRendererService<TDataSeries, TRenderableSeries>.CanUpdateRenderSeries(RenderSeries, LineData))
				{
					ChartRendererService<TDataSeries, TRenderableSeries>.UpdateRenderSeries(RenderSeries, LineData);
				}
				else
				{
					RenderSeries = ChartRendererService<TDataSeries, TRenderableSeries>.BuildRenderableSeries(LineData);
				}
			}
			else
			{
				RenderSeries = ChartRendererService<TDataSeries, TRenderableSeries>.BuildRenderableSeries(LineData);
			}

			UpdateLegend();
		}
		public abstract void UpdateLegend();
		public abstract void SetSelected(bool selected);
		#endregion
	}

}
