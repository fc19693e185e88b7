namespace C1.C1Excel { public class Placeholder {} }
