namespace Models.Payment
{
    /// <summary>
    /// Price is in cents, so 19.90 is stored as 1990.
    /// </summary>
    public struct PriceResult
    {
        /// <summary>
        /// PriceId from Stripe
        /// </summary>
        public string PriceId { get; set; }
        /// <summary>
        /// Price in Cent
        /// </summary>
        public int Price { get; set; }
    }
}
