/// <summary>
/// A named permission with a granted flag, matched by name and serialized as XML.
/// </summary>
public class cl_Rechte
{
    private bool erlaubt;
    private string name;

    public string Name
    {
        get => name;
        set => name = value;
    }

    public bool Erlaubt
    {
        get => erlaubt;
        set => erlaubt = value;
    }
}
