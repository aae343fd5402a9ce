Imports System.Windows.Media.Effects
Imports System.Windows

Namespace Shaders

    ''' <summary>
    ''' Effect whose pixel shader is loaded by name. Input feeds sampler register s0 and Value feeds
    ''' constant register c0.
    ''' Each .ps resource here is ps_2_0 bytecode assembled from the .asm file of the same name.
    ''' </summary>
    Class WindowShader : Inherits ShaderEffect

        ''' <summary>
        ''' The input to the shader effect
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly InputProperty As DependencyProperty = RegisterPixelShaderSamplerProperty("Input", GetType(WindowShader), 0)


        ''' <summary>
        ''' The Value of the shader effect
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(WindowShader), New UIPropertyMetadata(0.0, PixelShaderConstantCallback(0)))

        Public Sub New(ByVal shader As String)

            Dim pixel_shader = New PixelShader()
            ' Relative pack URI into the "GalroLix" assembly, so the name must match a
            ' compiled .ps resource under Shaders. For example, "Fold" becomes
            ' "/GalroLix;component/Shaders/Fold.ps".
            pixel_shader.UriSource = New Uri("/GalroLix;component/Shaders/" & shader & ".ps", UriKind.Relative)
            With Me
                .PixelShader = pixel_shader

                'Update each DependencyProperty that's registered with a ShaderEffect in order to set 
                '- PixelShader's shader regiser with the corresponding values.
                .UpdateShaderValue(InputProperty)
                .UpdateShaderValue(ValueProperty)
            End With
        End Sub
        Public Property Input() As System.Windows.Media.Brush
            Get
                Return CType(Me.GetValue(InputProperty), System.Windows.Media.Brush)
            End Get
            Set(ByVal value As System.Windows.Media.Brush)
                Me.SetValue(InputProperty, value)
            End Set
        End Property
        Public Property Value() As Double
            Get
                Return CType(GetValue(ValueProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(ValueProperty, value)
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Adds Width in register c1 and Height in c2. Register c0 stays with the inherited Value, so
    ''' the shader must read its constants in that order.
    ''' </summary>
    Class WindowShaderExtended : Inherits WindowShader

        ''' <summary>
        ''' The width
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly WidthProperty As DependencyProperty = DependencyProperty.Register("Width", GetType(Double), GetType(WindowShaderExtended), New UIPropertyMetadata(0.0, PixelShaderConstantCallback(1)))

        ''' <summary>
        ''' The height
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly HeightProperty As DependencyProperty = DependencyProperty.Register("Height", GetType(Double), GetType(WindowShaderExtended), New UIPropertyMetadata(0.0, PixelShaderConstantCallback(2)))

        Public Sub New(ByVal shader As String, width As Integer, height As Integer)
            ' The base constructor assigns the PixelShader first, so the register writes below
            ' have a shader to go to.
            MyBase.New(shader)
            ' Integer sizes become doubles because shader constants are floating point, so 800
            ' becomes 800.0.
            Me.Width = width
            Me.Height = height

            ' Setting a property to its default 0.0 raises no change callback, so these calls push
            ' the registers even when width or height is zero.
            UpdateShaderValue(WidthProperty)
            UpdateShaderValue(HeightProperty)
        End Sub
        Public Property Width() As Double
            Get
                Return CType(GetValue(WidthProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(WidthProperty, value)
            End Set
        End Property
        Public Property Height() As Double
            Get
                Return CType(GetValue(HeightProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(HeightProperty, value)
            End Set
        End Property
    End Class
End Namespace
