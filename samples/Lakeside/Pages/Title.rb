# The title page; its layout is Title.xaml beside it. The chime sounds each time it is shown.
class Title < Ixteria::UI::Controls::Page
  def initialize(name, frame, path)
    super(name, frame, path)
  end

  def OnNavigatedTo(previous_page, e)
    super(previous_page, e)
    self.Game.Audios["Chime"].Play
  end
end
