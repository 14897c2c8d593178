using System.Windows.Forms;
namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Предоставляет интерфейс для проверки объектов на корректность состояния
    /// </summary>
    public interface IValidator
    {
        /// <summary>
        /// Проверяет объект о состоянии и генерит исключение в случае некорректного состояния объекта
        /// </summary>
        /// <param name="obj"></param>
        void Validate(object obj);

        /// <summary>
        /// Выполняет проверку состояния объекта
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        bool TryValidate(object obj);
    }
}
