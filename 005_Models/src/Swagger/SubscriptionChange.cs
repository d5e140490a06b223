/*
 * Wraps a payload of any type together with a password string.
 */
namespace Models.Swagger
{
    public struct SubscriptionChange<T>
    {
        public T Data { get; set; }
        public string password { get; set; }
    }
}
