/*
 * Checks that Protocolo joins the preview parts with no separators in a fixed order, drops
 * unchecked parts, and lets flags choose the date and time layouts.
 */
using System;
using ElleBex.Objetos;
using Xunit;

namespace ElleBex.Testes
{
    /// <summary>
    /// The protocol preview of the protocol screen: its parts, their order and formats.
    /// </summary>
    public class ProtocoloTestes
    {
        /// <summary>
        /// The day, month, hour and second digits all differ, so each layout's digit order shows in
        /// the expected strings.
        /// </summary>
        static readonly DateTime Data = new DateTime(2026, 12, 15, 14, 7, 9);

        static Mascara NovaMascara(string Numero, bool? Canal, bool? MostraData, bool? Hora, bool? Sequencial, bool? DataInvertida, bool? HoraInvertida)
        {
            return new Mascara
            {
                numeroPreDefinido = Numero, mostrarNumeroDoCanal = Canal, mostrarData = MostraData, mostrarHora = Hora,
                mostrarNumeroSequencial = Sequencial, dataInvertida = DataInvertida, horaInvertida = HoraInvertida
            };
        }

        [Fact]
        public void PartesSaemNaOrdemNumeroCanalDataHoraSequencial()
        {
            // The second argument is the sequential number and the third is the channel, so "12"
            // lands last and "3" follows "55".
            var p = new Protocolo(NovaMascara("55", true, true, true, true, false, false), "12", "3", Data);

            // When not inverted, the date reads day-month-year and the time reads
            // hour-minute-second.
            Assert.Equal("55" + "3" + "15122026" + "140709" + "12", p.montarPreVisualizacao());
        }

        [Fact]
        public void DataEHoraInvertidasOuSemEscolhaSaemAnoPrimeiroESegundosPrimeiro()
        {
            Assert.Equal("5520261215090714", new Protocolo(NovaMascara("55", false, true, true, false, true, true), "12", "3", Data).montarPreVisualizacao());
            // A null channel or sequential flag leaves that part out, but a null inversion flag
            // gives the same result as true.
            Assert.Equal("5520261215090714", new Protocolo(NovaMascara("55", null, true, true, null, null, null), "12", "3", Data).montarPreVisualizacao());
        }

        [Fact]
        public void NumeroCerquilhaViraEspacoEPartesDesmarcadasFicamDeFora()
        {
            var p = new Protocolo(NovaMascara("#", false, false, false, true, null, null), "000001", "001", Data);

            Assert.Equal(" 000001", p.montarPreVisualizacao());
        }
    }
}
