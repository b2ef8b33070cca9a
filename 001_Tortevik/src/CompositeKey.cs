#pragma warning disable 169

// For 2-tuple-keyed dictionaries.
struct CompositeKey<X, Y>
{
    public X a_key;
    public Y b_key;
}
