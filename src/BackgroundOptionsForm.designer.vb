Partial Public Class BackgroundOptionsForm
    Inherits Form

    Private ReadOnly enabledOption As New CheckBox With {
        .Text = "Remove background",
        .Checked = True,
        .Dock = DockStyle.Fill
    }
    Private ReadOnly autoOption As New CheckBox With {
        .Text = "Detect background color from corners",
        .Checked = True,
        .Dock = DockStyle.Fill
    }
    Private ReadOnly protectOption As New CheckBox With {
        .Text = "Protect dark details and small outline gaps",
        .Checked = True,
        .Dock = DockStyle.Fill
    }
    Private ReadOnly smoothOption As New CheckBox With {
        .Text = "Smooth edges and clean dark fringes",
        .Checked = True,
        .Dock = DockStyle.Fill
    }
    Private ReadOnly allOption As New CheckBox With {
        .Text = "Remove matching color inside icons too",
        .Dock = DockStyle.Fill
    }
    Private ReadOnly toleranceInput As New NumericUpDown With {
        .Minimum = 0,
        .Maximum = 128,
        .Value = 32,
        .Dock = DockStyle.Right,
        .Width = 90
    }

End Class
