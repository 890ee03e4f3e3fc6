//
// Implementación del patrón observador.
//
// Notas: La programación orientada a eventos es un concepto importante pero
// muy sencillo.
//
// Este patrón consiste en delegar las acciones a realizar en otros componentes
// (Observadores). Se crea una relación observador & observado registrados a
// través de la interfaz común observador.
//
// El observado se encarga a través del envio del evento, de llamar al método
// de los observadores que indiquen la plataforma que se quiere observar (evento)
// y se encargue de realizar una acción.
//
// De otro lado se ha creado un observador extendido que publica determinados
// tipos de eventos en "canales" a los que se suscriben observadores que deseen
// recibirlos.
//
// Para ello se utiliza la interfaz observador o suscriptor para la gestión de
// canales y así evitar que el publisher gestione los canales específicos.

using System;

namespace Observer
{
	/// <summary>
	/// Base for every event: holds the object that raised it, set once in the constructor and
	/// read-only afterwards. ObserverEvent passes its observable here, and ChannelEvent passes its
	/// publisher. Source is typed as object, so a receiver must cast it back to learn which sender
	/// it came from.
	/// </summary>
	[Serializable()]
	public abstract class EventBase
	{
		/// <summary>
		/// Only ever assigned in the constructor.
		/// </summary>
		private object mSource;

		public EventBase(object Source)
		{
			mSource = Source;
		}

		public object Source
		{
			get { return mSource; }
		}
	}
}
